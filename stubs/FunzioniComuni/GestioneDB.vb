' Stand-in for the maker's helper library (FunzioniComuni), which cannot be had: stored-procedure
' helpers over System.Data.SqlClient, written from their callers.
Imports System.Data
Imports System.Data.SqlClient

Public Class GestioneDB

    ''' <summary>
    ''' One named stored-procedure parameter; its value travels as NVARCHAR, Nothing as NULL.
    ''' </summary>
    Public Class ParametroSql
        Public Property Nome As String
        Public Property Valore As String
    End Class

    Public Class GestioneDati

        Private Function CreaComando(ByVal Connessione As SqlConnection, ByVal NomeProcedura As String, ByVal Parametri As List(Of ParametroSql)) As SqlCommand
            Dim Comando As New SqlCommand(NomeProcedura, Connessione)
            Comando.CommandType = CommandType.StoredProcedure
            For Each Parametro As ParametroSql In Parametri
                Comando.Parameters.Add(Parametro.Nome, SqlDbType.NVarChar).Value = If(Parametro.Valore, CObj(DBNull.Value))
            Next
            Return Comando
        End Function

        ''' <summary>
        ''' Runs the procedure and hands back its open reader; the caller closes it.
        ''' </summary>
        Public Function SP_RestituisciDataReader(ByVal Connessione As SqlConnection, ByVal NomeProcedura As String, ByVal Parametri As List(Of ParametroSql)) As SqlDataReader
            Using Comando As SqlCommand = CreaComando(Connessione, NomeProcedura, Parametri)
                Return Comando.ExecuteReader()
            End Using
        End Function

        ''' <summary>
        ''' Runs the procedure and returns "OK", or the error's message when it fails.
        ''' </summary>
        Public Function SP_Execute(ByVal Connessione As SqlConnection, ByVal NomeProcedura As String, ByVal Parametri As List(Of ParametroSql)) As String
            Try
                Using Comando As SqlCommand = CreaComando(Connessione, NomeProcedura, Parametri)
                    Comando.ExecuteNonQuery()
                End Using
                Return "OK"
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

    End Class

End Class
