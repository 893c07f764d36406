Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net

Namespace Classes
    Public Class CLS_WebUtils
        ''' <summary>
        ''' Includes HttpOnly cookies, which the page script cannot read.
        ''' </summary>
        Private Const INTERNET_COOKIE_HTTPONLY As Integer = &H2000

        <DllImport("wininet.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
        Public Shared Function InternetGetCookieEx(ByVal url As String, ByVal cookieName As String, ByVal cookieData As StringBuilder, ByRef size As Integer, ByVal dwFlags As Integer, ByVal lpReserved As IntPtr) As Boolean
        End Function

        <DllImport("wininet.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
        Public Shared Function InternetSetCookie(ByVal lpszUrlName As String, ByVal lpszCookieName As String, ByVal lpszCookieData As String) As Boolean
        End Function

        Public Shared Function GetCookie(ByVal URL As String) As String
            ' 8192 * 16 = 131072 characters. On failure size holds the required length.
            Dim datasize As Integer = 8192 * 16
            Dim cookieData As New StringBuilder(datasize)

            ' Returns Nothing both on failure and when no cookie exists.
            If InternetGetCookieEx(URL, Nothing, cookieData, datasize, INTERNET_COOKIE_HTTPONLY, IntPtr.Zero) AndAlso cookieData.Length > 0 Then
                Return cookieData.ToString()
            Else
                Return Nothing
            End If
        End Function

        Public Shared Function GetCookieContainer(uri As Uri) As CookieContainer
            Dim cookieContainer As CookieContainer = Nothing
            Dim datasize As Integer = 8192 * 16
            Dim cookieData As StringBuilder = New StringBuilder(datasize)

            If Not InternetGetCookieEx(uri.ToString(), Nothing, cookieData, datasize, INTERNET_COOKIE_HTTPONLY, IntPtr.Zero) Then
                If datasize < 0 Then
                    Return Nothing
                End If

                ' Allocate stringbuilder large enough to hold the cookie
                cookieData = New StringBuilder(datasize)

                If Not InternetGetCookieEx(uri.ToString(), Nothing, cookieData, datasize, INTERNET_COOKIE_HTTPONLY, IntPtr.Zero) Then
                    Return Nothing
                End If
            End If

            If cookieData.Length > 0 Then
                cookieContainer = New CookieContainer()
                ' WinINet separates cookies with ";" but SetCookies expects ",". For example,
                ' "a=1; b=2" becomes "a=1, b=2".
                cookieContainer.SetCookies(uri, cookieData.ToString().Replace(";"c, ","c))
            End If

            Return cookieContainer
        End Function

        Public Shared Sub DeleteCookies()
            ' Waits for rundll32 to exit so clearing finishes before the next page loads. The
            ' WinINet store is shared with every WebBrowser of the same user.
            Dim P As Process = Process.Start("rundll32.exe", "InetCpl.cpl,ClearMyTracksByProcess 255")
            P.WaitForExit()
        End Sub
    End Class
End Namespace
