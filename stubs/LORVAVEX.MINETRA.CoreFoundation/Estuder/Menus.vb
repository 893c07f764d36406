' Stand-in for the maker's Estuder menus and ribbon, in the Estuder database: menu entries are rows
' of dbdbfile01 (Tipo01 0 = item, 1 = option that starts ARCHIVO01 with PARAM01) and ribbon
' elements rows of dbRibbonConfiguration (ItemType 0 page, 1 group, 2 item).
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
    Public Class CLS_MenuInfo
        Public Property Id As Integer
        Public Property ParentId As Integer
        Public Property OptionName As String
        Public Property Description As String
        Public Property ProgramCode As String
    End Class

    Public Class CLS_MenuOptionInfo
        Public Property OptionType As String
        Public Property AssemblyPath As String
        Public Property Parameters As String
        Public Property Icon As Byte()
        Public Property UrlDocumentation As String
    End Class

    Public Class CLS_RibbonConfigurationInfo
        Public Property Descripcion As String
        Public Property ParentId As Integer
        Public Property Order As Integer
        Public Property ItemType As Integer
        Public Property ProgramCode As String
        Public Property MenuOptionId As Integer
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
    Friend Module Estuder
        Public Function Insert(sql As String, values As Dictionary(Of String, Object), table As String) As Integer
            SqlHelper.ExecuteNonQuery(sql, [GLOBAL].CONFIG.EstuderConnectionString, values)
            Return Convert.ToInt32(SqlHelper.ExecuteScalar(String.Format("SELECT MAX(Id) FROM {0}", table), [GLOBAL].CONFIG.EstuderConnectionString))
        End Function
    End Module

    Public Class CLS_MENU
        Private Const InsertSql As String = "INSERT INTO dbdbfile01 (PARENT01, NOMBRE01, DESC01, Tipo01, TIPOOPC01, ARCHIVO01, PARAM01, ICONO01, URL01, ProgramCode) VALUES (@parent, @name, @desc, @tipo, @type, @file, @params, @icon, @url, @code)"

        ''' <summary>The entry named like the filter under its parent, with every entry below it.</summary>
        Public Function FindBy(filter As CLS_MenuInfo) As List(Of CLS_MenuInfo)
            Dim all = SqlHelper.ExecuteDatatable("SELECT Id, PARENT01, NOMBRE01, DESC01, ProgramCode FROM dbdbfile01", [GLOBAL].CONFIG.EstuderConnectionString).Rows.Cast(Of DataRow).
                Select(Function(r) New CLS_MenuInfo With {.Id = CInt(r(0)), .ParentId = CInt(r(1)), .OptionName = r(2).ToString(), .Description = r(3).ToString(), .ProgramCode = r(4).ToString()}).ToList()
            Dim found = all.Where(Function(m) m.ParentId = filter.ParentId AndAlso m.OptionName = filter.OptionName).ToList()
            Dim i = 0
            While i < found.Count
                Dim parent = found(i).Id
                found.AddRange(all.Where(Function(m) m.ParentId = parent))
                i += 1
            End While
            Return found
        End Function

        Public Function CreateMenuItem(parentId As Integer, caption As String, description As String, programCode As String) As Integer
            Return Add(parentId, caption, description, 0, Nothing, Nothing, Nothing, Nothing, Nothing, programCode)
        End Function

        Public Function CreateMenuItem(menu As CLS_MenuInfo, menuOption As CLS_MenuOptionInfo) As Integer
            If menuOption Is Nothing Then Return CreateMenuItem(menu.ParentId, menu.OptionName, menu.Description, menu.ProgramCode)
            Return Add(menu.ParentId, menu.OptionName, menu.Description, 1, menuOption.OptionType, menuOption.AssemblyPath, menuOption.Parameters, menuOption.Icon, menuOption.UrlDocumentation, menu.ProgramCode)
        End Function

        ''' <summary>An option that opens another option of the menu (its Id).</summary>
        Public Function CreateMenuOption(parentId As Integer, caption As String, description As String, optionType As String, optionId As Integer, icon As Byte(), url As String, programCode As String, reserved As String) As Integer
            Return Add(parentId, caption, description, 1, optionType, optionId.ToString(), Nothing, icon, url, programCode)
        End Function

        Public Function CreateMenuOption(parentId As Integer, caption As String, description As String, optionType As String, assemblyPath As String, parameters As String, icon As Byte(), url As String, programCode As String, reserved As String) As Integer
            Return Add(parentId, caption, description, 1, optionType, assemblyPath, parameters, icon, url, programCode)
        End Function

        Private Function Add(parentId As Integer, caption As String, description As String, tipo As Integer, optionType As String, file As String, parameters As String, icon As Byte(), url As String, programCode As String) As Integer
            Return Insert(InsertSql, New Dictionary(Of String, Object) From {{"@parent", parentId}, {"@name", caption}, {"@desc", description}, {"@tipo", tipo}, {"@type", optionType},
                {"@file", file}, {"@params", parameters}, {"@icon", icon}, {"@url", url}, {"@code", programCode}}, "dbdbfile01")
        End Function
    End Class

    Public Class CLS_RibbonConfiguration
        Public Function GetSimpleTable() As DataTable
            Return SqlHelper.ExecuteDatatable("SELECT Id, Description, ParentId, ItemType, ProgramCode, MenuOptionId, Orden FROM dbRibbonConfiguration", [GLOBAL].CONFIG.EstuderConnectionString)
        End Function

        ''' <summary>The menu options: Id and caption (Opcion).</summary>
        Public Function GetOptionMenu() As DataTable
            Return SqlHelper.ExecuteDatatable("SELECT Id, NOMBRE01 AS Opcion FROM dbdbfile01 WHERE Tipo01 = 1", [GLOBAL].CONFIG.EstuderConnectionString)
        End Function

        Public Function InsertParent(info As CLS_RibbonConfigurationInfo) As Integer
            Return InsertChild(info)
        End Function

        Public Function InsertChild(info As CLS_RibbonConfigurationInfo) As Integer
            Return Insert("INSERT INTO dbRibbonConfiguration (Description, ParentId, ItemType, ProgramCode, MenuOptionId, Orden) VALUES (@desc, @parent, @type, @code, @option, @order)",
                New Dictionary(Of String, Object) From {{"@desc", info.Descripcion}, {"@parent", info.ParentId}, {"@type", info.ItemType}, {"@code", info.ProgramCode}, {"@option", info.MenuOptionId}, {"@order", info.Order}}, "dbRibbonConfiguration")
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
    ''' <summary>The reports of eBook (members added by the parts that call them).</summary>
    Partial Public Class CLS_ReportBAL
    End Class
End Namespace
