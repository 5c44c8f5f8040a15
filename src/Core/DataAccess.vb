Imports System.Configuration
Imports System.Data.Common

Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Runs SELECTs on the database named by the connection string "CAS" of Web.config.</summary>
    Public Class DataAccess
        ''' <summary>Fills a DataTable from Sql, whose parameters @p0, @p1, ... take Values in order.</summary>
        Public Shared Function GetDataTable(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            ' A missing "CAS" entry leaves Setting as Nothing, so reading ProviderName throws
            ' before any connection is made.
            Dim Setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("CAS")
            Dim Factory As DbProviderFactory = DbProviderFactories.GetFactory(Setting.ProviderName)
            Dim dt As New DataTable
            Using Con As DbConnection = Factory.CreateConnection()
                Con.ConnectionString = Setting.ConnectionString
                Using Cmd As DbCommand = Con.CreateCommand()
                    Cmd.CommandText = Sql
                    ' Parameter names come from the position, so with Values ("a", Nothing) the
                    ' command gets @p0 = "a" and @p1 = DBNull; with no Values, no parameter is
                    ' added.
                    For i As Integer = 0 To Values.Length - 1
                        Dim Param As DbParameter = Cmd.CreateParameter()
                        Param.ParameterName = "@p" & i
                        ' ADO.NET reads DBNull.Value as SQL NULL, while a parameter left at
                        ' Nothing counts as having no value.
                        Param.Value = If(Values(i), DBNull.Value)
                        Cmd.Parameters.Add(Param)
                    Next
                    Using Adapter As DbDataAdapter = Factory.CreateDataAdapter()
                        Adapter.SelectCommand = Cmd
                        ' Fill opens a closed connection and closes it again, so Con is never
                        ' opened here; the table gets the columns the SELECT names.
                        Adapter.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function
    End Class
End Namespace
