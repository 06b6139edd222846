' Stand-in for Microsoft.ApplicationBlocks.Data (SqlHelper), which no registry serves here.
' Only the two members that the service calls; each runs its command on a new SqlConnection.
Namespace Microsoft.ApplicationBlocks.Data

    Public NotInheritable Class SqlHelper

        Private Shared Function NewCommand(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters() As SqlParameter) As SqlCommand
            Dim cmd As New SqlCommand(commandText, connection)
            cmd.CommandType = commandType
            ' Unlike the library, which skips Nothing entries and sends a Nothing input value as
            ' DBNull, this stub adds each parameter unchanged.
            cmd.Parameters.AddRange(commandParameters)
            Return cmd
        End Function

        Public Shared Function ExecuteDataset(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As DataSet
            Using cn As New SqlConnection(connectionString)
                Dim ds As New DataSet
                Call New SqlDataAdapter(NewCommand(cn, commandType, commandText, commandParameters)).Fill(ds)
                Return ds
            End Using
        End Function

        Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
            Using cn As New SqlConnection(connectionString)
                cn.Open()
                Return NewCommand(cn, commandType, commandText, commandParameters).ExecuteNonQuery()
            End Using
        End Function

    End Class

End Namespace
