Imports System.Data.SqlClient

Namespace Global.MPLicense

    ''' <summary>
    ''' The local database of the settings that MPSync holds.
    ''' </summary>
    Public Class Config

        ''' <summary>
        ''' Each call builds a new, unopened SqlConnection from the getters below, so a changed
        ''' setting is used by the next command. The caller must open the connection and dispose of
        ''' it.
        ''' </summary>
        Public Shared Function getDBCommand() As IDbCommand
            Return New SqlCommand() With {.Connection = New SqlConnection($"Data Source={getLocalSQLServer()};Initial Catalog={getLocalDBName()};Persist Security Info=True;User ID={getLocalDBUsername()};Password={getLocalDBPassword()}")}
        End Function

        ''' <summary>
        ''' Each getter reads the shared MPSync settings on every call, and nothing is cached.
        ''' </summary>
        Public Shared Function getLocalSQLServer() As String
            Return MPSync.MPSync._MPSettings.LocalSQLServer
        End Function

        Public Shared Function getLocalDBName() As String
            Return MPSync.MPSync._MPSettings.LocalDBName
        End Function

        Public Shared Function getLocalDBUsername() As String
            Return MPSync.MPSync._MPSettings.LocalDBUsername
        End Function

        Public Shared Function getLocalDBPassword() As String
            Return MPSync.MPSync._MPSettings.LocalDBPassword
        End Function

    End Class

End Namespace
