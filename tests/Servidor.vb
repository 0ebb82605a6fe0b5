Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) once for the tests that need a database, on a
''' free port with a temporary data folder, and stops it at the end. Each test uses its own database.
''' </summary>
Public Class Servidor
    Implements IDisposable

    Public Shared ReadOnly Raiz As String = BuscarRaiz()
    Private Shared Puerto As Integer
    Private ReadOnly Proceso As Process
    Private ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Puerto = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        Dim config As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name
        Dim dll As String = Path.Combine(Raiz, "stubs", "SqlServer", "bin", config, "net10.0", "SqlServer.dll")
        Proceso = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ " & Puerto & " """ & Carpeta & """") With {.UseShellExecute = False})
        Esperar(Puerto, "The SQL Server stand-in")
    End Sub

    ''' <summary>Waits up to ten seconds for a server to accept connections on 127.0.0.1.</summary>
    Public Shared Sub Esperar(ByVal puertoServidor As Integer, ByVal nombre As String)
        For intento As Integer = 1 To 100
            Try
                Using cliente As New TcpClient("127.0.0.1", puertoServidor)
                End Using
                Return
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New Exception(nombre & " did not start.")
    End Sub

    Public Shared Function Conexion(ByVal db As String) As String
        Return "Data Source=127.0.0.1," & Puerto & ";Initial Catalog=" & db & ";User ID=sa;Password=sa"
    End Function

    ''' <summary>Runs scripts (text, or a file under the root) into a database, batch by batch.</summary>
    Public Shared Sub Cargar(ByVal db As String, ParamArray scripts As String())
        Using cn As New SqlConnection(Conexion(db))
            cn.Open()
            For Each script As String In scripts
                If script.EndsWith(".sql") Then script = File.ReadAllText(Path.Combine(Raiz, script))
                For Each lote As String In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If lote.Trim() <> "" Then
                        Using cmd As New SqlCommand(lote, cn)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                Next
            Next
        End Using
    End Sub

    ''' <summary>Runs one statement, its values bound as @p0, @p1...; returns the first column of its first row.</summary>
    Public Shared Function Valor(ByVal db As String, ByVal consulta As String, ByVal ParamArray valores As Object()) As Object
        Using cn As New SqlConnection(Conexion(db))
            cn.Open()
            Using cmd As New SqlCommand(consulta, cn)
                For i As Integer = 0 To valores.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(valores(i), DBNull.Value))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Shared Function BuscarRaiz() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "LanreVan.slnx"))
            dir = Path.GetDirectoryName(dir)
        End While
        Return dir
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        Proceso.Kill()
        Proceso.WaitForExit()
        Directory.Delete(Carpeta, True)
    End Sub
End Class

<CollectionDefinition("BaseDeDatos")>
Public Class BaseDeDatos
    Implements ICollectionFixture(Of Servidor)
End Class
