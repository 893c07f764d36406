-- Schema of the stand-in password database: the users who may log in, with one user.
CREATE TABLE dbUSUARIOS (LOGIN TEXT PRIMARY KEY, PASSWORD TEXT NOT NULL, INICIALES TEXT, NOMBRE TEXT, EMAIL TEXT);
INSERT INTO dbUSUARIOS (LOGIN, PASSWORD, INICIALES, NOMBRE, EMAIL) VALUES ('admin', 'admin', 'ADM', 'Administrador', 'admin@localhost');
