Imports System.Globalization
Imports System.IO
Imports System.Web.Hosting

Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>General functions of the pages: the site's error log and the conversions of dates and codes.</summary>
    Public Class GenFunction
        Private Shared ReadOnly LogLock As New Object

        ''' <summary>Appends one line with the time, the user, the machine, the message and the exception to App_Data/ErrorLog.txt.</summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal ex As Exception, ByVal UserID As String, ByVal MacName As String)
            Dim Line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " | User: " & UserID & " | Machine: " & MacName & " | " & Message & " | " & ex.ToString().Replace(Environment.NewLine, " ")
            SyncLock LogLock
                File.AppendAllText(HostingEnvironment.MapPath("~/App_Data/ErrorLog.txt"), Line & Environment.NewLine)
            End SyncLock
        End Sub

        ''' <summary>Parses Text written exactly in DateFormat; False when it is not a date in that format.</summary>
        Public Function ConvertToDate(ByVal Text As String, ByRef Result As Date, ByVal DateFormat As String) As Boolean
            Return Date.TryParseExact(Text, DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, Result)
        End Function

        ''' <summary>The date read from a DataRow, written in DateFormat.</summary>
        Public Function GetDateString(ByVal Value As Object, ByVal DateFormat As String) As String
            Return CDate(Value).ToString(DateFormat, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The word shown for a patient's sex code.</summary>
        Public Function GetGender(ByVal Sex As Object) As String
            Select Case Sex.ToString()
                Case "M" : Return "Male"
                Case "F" : Return "Female"
                Case Else : Return ""
            End Select
        End Function
    End Class
End Namespace
