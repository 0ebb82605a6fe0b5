' Wraps one SqlConnection and one reusable SqlCommand so callers can set a connection string, open
' it, set command text and parameters, and then run the command as a data reader, a non-query
' returning a count, or a filled DataSet, optionally inside a transaction. Every execute method
' uses the same command object, so it sees whatever text, parameters and transaction were set
' before. Most failures are caught and stored in oError rather than thrown, and callers see
' Nothing or 0 as the result. Open must run before executing, and GetTrans must run before
' CommitTrans or RollbackTrans.
Imports System.Data.SqlClient
Public Enum nmTipoBD
    SqlServer
    Oracle
End Enum

Public Class SQL

    Private strPConexion, strSql As String
    Private oConexion As SqlConnection
    Private oCommand As SqlCommand
    Private Trans As SqlTransaction

    Public TipoBD As nmTipoBD

    ''' <summary>
    ''' Starts as a non-null placeholder and keeps the last caught exception; later successful calls
    ''' don't clear it.
    ''' </summary>
    Public oError As System.Exception = New System.Exception

    Public ReadOnly Property Connection() As SqlConnection
        Get
            Return oConexion
        End Get
    End Property

    Public Property tConexion() As String
        Get
            Return strPConexion
        End Get
        Set(ByVal Value As String)
            strPConexion = Value
        End Set
    End Property

    Public Property tSql() As String
        Get
            Return strSql
        End Get
        Set(ByVal Value As String)
            strSql = Value
            ' Pushes the text into the shared command at once, so the next execute call runs it
            ' with whatever parameters are already attached.
            oCommand.CommandText = strSql
        End Set
    End Property

    Public Sub New()

        oConexion = New SqlConnection
        oCommand = New SqlCommand
        oCommand.Connection = oConexion

    End Sub

    Public Sub New(ByVal tCon As String)

        oConexion = New SqlConnection
        oCommand = New SqlCommand
        Open(tCon)
        oCommand.Connection = oConexion

    End Sub

    Public Sub Open()
        ' An empty or null string is thrown straight to the caller, unlike connection failures,
        ' which only set oError.
        If String.IsNullOrEmpty(strPConexion) Then
            Throw (New System.Exception("No se ha definido el string de Conexión"))
        End If
        Try
            oConexion.ConnectionString = strPConexion
            oConexion.Open()
        Catch ex As System.Exception
            oError = ex
        End Try
    End Sub

    Public Sub Open(ByVal tCon As String)
        If String.IsNullOrEmpty(tCon) Then
            Throw (New System.Exception("No se ha definido el string de Conexión"))
        End If
        Try
            strPConexion = tCon
            oConexion.ConnectionString = tCon
            oConexion.Open()
        Catch ex As System.Exception
            oError = ex
        End Try
    End Sub

    Public Sub Close()
        oConexion.Close()
        oConexion.Dispose()
    End Sub
    Public Sub AddParameter(ByVal NombreParametro As String, ByVal Valor As Object)
        ' Parameters stay on the command across tSql changes until ClearParameter runs.
        oCommand.Parameters.Add(NombreParametro, Valor)
    End Sub
    Public Sub ClearParameter()
        oCommand.Parameters.Clear()
    End Sub
    Public Function ExecuteSql() As SqlDataReader
        Try
            ' Zero means no time limit, and it overwrites any value set through TimeOut before the
            ' reader runs.
            oCommand.CommandTimeout = 0
            Return (oCommand.ExecuteReader())
        Catch ex As System.Exception
            oError = ex
            Return Nothing
        End Try
    End Function

    Function TimeOut(ByVal valor As Integer)
        Try
            oCommand.CommandTimeout = valor
        Catch ex As System.Exception
            oError = ex
            Return Nothing
        End Try
    End Function

    Public Function ExecuteTrans() As Integer
        Try
            Return (oCommand.ExecuteNonQuery())
        Catch ex As System.Exception
            oError = ex
            ' A failure returns 0, which looks the same as a statement that affected no rows.
            Return 0
        End Try
    End Function

    Public Function GetDataSet() As System.Data.DataSet
        Dim oDataAdapter As SqlDataAdapter = New SqlDataAdapter()
        Try
            ' The adapter's first result table, named "Table" by default, is renamed to
            ' "Resultado" in the DataSet.
            oDataAdapter.TableMappings.Add("Table", "Resultado")
            oDataAdapter.SelectCommand = oCommand
            Dim ds As DataSet = New DataSet("Resultado")
            oDataAdapter.Fill(ds)
            Return ds
        Catch ex As System.Exception
            oError = ex
        End Try
    End Function
    Public Sub GetTrans()
        Try
            Trans = oConexion.BeginTransaction()
            ' From here on, every execute call runs inside this transaction until it is committed
            ' or rolled back.
            oCommand.Transaction = Trans
        Catch ex As System.Exception
            oError = ex
        End Try
    End Sub
    Public Sub CommitTrans()
        Try
            ' If GetTrans never ran, Trans is Nothing, and the resulting exception is only stored
            ' in oError.
            Trans.Commit()
        Catch ex As System.Exception
            oError = ex
        End Try
    End Sub
    Public Sub RollbackTrans()
        Try
            Trans.Rollback()
        Catch ex As System.Exception
            oError = ex
        End Try
    End Sub

End Class
