' Replacement for the Data Access Application Block's SqlHelper (not served by NuGet): only the
' members the library calls, each taking (connection string, CommandType, command text,
' ParamArray SqlParameter) and doing the work over System.Data.SqlClient.
Namespace Microsoft.ApplicationBlocks.Data

    Public NotInheritable Class SqlHelper

        Private Sub New()
        End Sub

        Private Shared Function PrepareCommand(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters() As SqlParameter) As SqlCommand
            Dim cmd As New SqlCommand(commandText, connection)
            cmd.CommandType = commandType
            If Not commandParameters Is Nothing Then
                For Each p As SqlParameter In commandParameters
                    If Not p Is Nothing Then cmd.Parameters.Add(p)
                Next
            End If
            Return cmd
        End Function

        ' Parameters are released from the command, so the caller can read OUTPUT values and pass
        ' the same parameter objects again.
        Private Shared Sub ReleaseParameters(ByVal cmd As SqlCommand)
            cmd.Parameters.Clear()
        End Sub

        Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
            Using cn As New SqlConnection(connectionString)
                cn.Open()
                Dim cmd As SqlCommand = PrepareCommand(cn, commandType, commandText, commandParameters)
                Dim intRows As Integer = cmd.ExecuteNonQuery()
                ReleaseParameters(cmd)
                Return intRows
            End Using
        End Function

        ' The reader owns its connection: closing the reader closes the connection.
        Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As SqlDataReader
            Dim cn As New SqlConnection(connectionString)
            Try
                cn.Open()
                Dim cmd As SqlCommand = PrepareCommand(cn, commandType, commandText, commandParameters)
                Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                cn.Close()
                Throw
            End Try
        End Function

        Public Shared Function ExecuteDataset(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As DataSet
            Using cn As New SqlConnection(connectionString)
                cn.Open()
                Dim cmd As SqlCommand = PrepareCommand(cn, commandType, commandText, commandParameters)
                Dim ds As New DataSet
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(ds)
                ReleaseParameters(cmd)
                Return ds
            End Using
        End Function

    End Class

End Namespace
