' Backs the order-monitor page with table setup, a version check, session checks and per-machine
' settings. ChecaTablas creates the four Comanderas tables when they are absent, so it must run
' before LeeConfiguracion, whose table adapter reads and writes Comanderas_Configuracion. Only
' ChecaTablas uses the shared connection and command fields; LeeConfiguracion goes through a typed
' table adapter with its own connection string. ChecaSeguridad and ChecaSeguridadEmpleado read
' session values under c_IdEmpleado and c_Permisos. ChecaVersion compares the configured version
' with one fetched over HTTP and returns an HTML notice.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Xml
Imports ComanderaWeb.ComanderaDataSetTableAdapters

Public Class ComanderaClass
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared by ChecaTablas, which opens it and closes it in its Finally block, so the connection
    ''' never stays open between requests.
    ''' </summary>
    Private conn As New SqlConnection(My.Settings.InfocajaConnectionString)
    Private cmd As New SqlCommand
    Private reader As SqlDataReader = Nothing

    ''' <summary>
    ''' Sends all four CREATE TABLE statements as one batch; each is guarded by a sysobjects name
    ''' lookup, so repeated calls leave existing tables and their data untouched.
    ''' </summary>
    Public Sub ChecaTablas()
        cmd.CommandText = "IF ((SELECT COUNT(*) " & _
            "FROM sysobjects " & _
            "WHERE name = 'Comanderas_Configuracion') = 0) CREATE TABLE Comanderas_Configuracion( " & _
              "[Maquina] varchar(50) NOT NULL, " & _
              "[IdParametro] int NOT NULL," & _
              "[NombreParametro] varchar(50) NOT NULL," & _
              "[Valor] varchar(max) NULL," & _
            "CONSTRAINT [PK_Comanderas_Configuracion] PRIMARY KEY CLUSTERED " & _
              "( [Maquina] ASC, [IdParametro] ASC ) ON [PRIMARY]) ON [PRIMARY]; "
        cmd.CommandText &= "IF ((SELECT COUNT(*) " & _
            "FROM sysobjects " & _
            "WHERE name = 'Comanderas_ComandasTerminadas') = 0) CREATE TABLE Comanderas_ComandasTerminadas( " & _
              "[IdMesa] int NOT NULL, " & _
              "[NumComanda] int NOT NULL," & _
              "[Terminada] datetime NULL," & _
            "CONSTRAINT [PK_Comanderas_ComandasTerminadas] PRIMARY KEY CLUSTERED " & _
              "( [IdMesa] ASC, [NumComanda] ASC ) ON [PRIMARY]) ON [PRIMARY]; "
        cmd.CommandText &= "IF ((SELECT COUNT(*) " & _
            "FROM sysobjects " & _
            "WHERE name = 'Comanderas_Configuracion_Tipo') = 0) CREATE TABLE Comanderas_Configuracion_Tipo( " & _
              "[Nombre] varchar(50) NOT NULL, " & _
              "[IdParametro] int NOT NULL," & _
              "[NombreParametro] varchar(50) NOT NULL," & _
              "[Valor] varchar(max) NULL," & _
            "CONSTRAINT [PK_Comanderas_Configuracion_Tipo] PRIMARY KEY CLUSTERED " & _
              "( [Nombre] ASC, [IdParametro] ASC ) ON [PRIMARY]) ON [PRIMARY]; "
        cmd.CommandText &= "IF ((SELECT COUNT(*) " & _
            "FROM sysobjects " & _
            "WHERE name = 'Comanderas_ProductosNoMonitoreados') = 0) CREATE TABLE Comanderas_ProductosNoMonitoreados( " & _
              "[IdProducto] int NOT NULL, " & _
            "CONSTRAINT [PK_Comanderas_ProductosNoMonitoreados] PRIMARY KEY CLUSTERED " & _
              "( [IdProducto] ASC ) ON [PRIMARY]) ON [PRIMARY]; "
        Try
            cmd.Connection = conn
            conn.Open()

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Rethrows after the Finally block has closed the connection, so the caller sees the
            ' original SQL error.
            Throw
        Finally
            conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty string when the server version is not higher or cannot be fetched,
    ''' otherwise an HTML message with a download link.
    ''' </summary>
    Public ReadOnly Property ChecaVersion() As String
        Get
            Dim Actualizacion As String = ""
            Dim VersionServidor As String = "0.0"
            Dim PaginaVersiones As String = "http://www.updates.example/ComanderasWeb/VersionComanderasWeb.xml"
            Dim reader As XmlReader
            ' With no network the server version stays "0.0", which converts to 0 and never
            ' exceeds the local version, so no notice is shown.
            If My.Computer.Network.IsAvailable Then
                Try
                    reader = XmlReader.Create(PaginaVersiones)

                    ' Each non-empty start element moves the reader onto its content and reads it
                    ' as text, so the last such element in the document supplies the version.
                    While (reader.Read())
                        If reader.IsStartElement() Then
                            If Not reader.IsEmptyElement Then
                                reader.Read()
                                reader.IsStartElement()
                                VersionServidor = reader.ReadString
                                VersionServidor = VersionServidor.Trim
                            End If
                        End If
                    End While

                Catch ex As Exception

                Finally
                    ' A failed download or parse is swallowed by the empty Catch, leaving whatever
                    ' version was read so far.
                    If reader IsNot Nothing Then reader.Close()
                End Try
            End If
            ' Both versions are turned into numbers by weighting up to four dot-separated parts by
            ' 10^6, 10^4, 10^2 and 1; for example "1.2.3" gives 1,000,000 + 20,000 + 300 =
            ' 1,020,300. Each part has to stay below 100 or it spills into the next place.
            Dim s As Double = 0.0
            Dim sn As Double = 0.0
            Dim arr() As String = My.Settings.Version.Split(".")
            Dim arrm() As String = VersionServidor.Split(".")
            Dim pos As Integer = 6
            For Each Num As String In arr
                s += CInt(Num) * 10 ^ pos
                pos -= 2
            Next
            pos = 6
            For Each Num As String In arrm
                sn += CInt(Num) * 10 ^ pos
                pos -= 2
            Next
            ' Only a strictly higher server number produces the notice; equal versions return an
            ' empty string.
            If sn > s Then
                Actualizacion = "Existe una nueva versión: " & VersionServidor & "<a href=""http://www.updates.example/ComanderasWeb/ComanderasWeb.exe"">descárguela de aquí</a>"
            End If

            Return Actualizacion
        End Get
    End Property
    ''' <summary>
    ''' True only when the session holds a non-zero employee id; a missing value counts as 0 and
    ''' gives False.
    ''' </summary>
    Public ReadOnly Property ChecaSeguridad() As Boolean
        Get
            Dim IdEmpleado As Integer = 0
            If Session("c_IdEmpleado") IsNot Nothing Then
                IdEmpleado = CInt(Session("c_IdEmpleado"))
            End If
            Return IdEmpleado <> 0
        End Get
    End Property

    ''' <summary>
    ''' Without session permissions this returns 101 zeros (indices 0 to 100); otherwise it returns
    ''' the array stored in session, whatever its length.
    ''' </summary>
    Public ReadOnly Property ChecaSeguridadEmpleado() As Integer()
        Get
            Dim Permisos(100) As Integer
            Permisos(100) = 0
            If Session("c_Permisos") IsNot Nothing Then
                Permisos = DirectCast(Session("c_Permisos"), Integer())
            End If
            Return Permisos
        End Get
    End Property

    ''' <summary>
    ''' Returns the values indexed by IdParametro, so Conf(1) is the monitoring interval and
    ''' Conf(33) the order direction, while index 0 holds "0". An empty array signals any failure.
    ''' </summary>
    Friend Function LeeConfiguracion(ByVal WBUUID As String) As String()
        Dim Conf() As String
        Dim da As New Comanderas_ConfiguracionTableAdapter
        Dim dt As New ComanderaDataSet.Comanderas_ConfiguracionDataTable
        Dim dr As ComanderaDataSet.Comanderas_ConfiguracionRow = Nothing
        ' The adapter expects an OLE DB string, so the provider is prefixed and Integrated
        ' Security=True is rewritten to the SSPI form that OLE DB accepts.
        da.Connection.ConnectionString = "Provider=SQLOLEDB;" & My.Settings.InfocajaConnectionString.Replace("Integrated Security=True", "Integrated Security=SSPI")
        Dim i As Integer = 0
        ' Position i-1 in this list and in ValoresConf belongs to IdParametro i, so both arrays
        ' must keep the same order and length (33 entries).
        Dim NombresParamConf() As String = {"Intervalo de monitoreo (segundos)", _
                                  "Tiempo para Amarillo (segundos)", _
                                  "Tiempo para Rojo (segundos)", _
                                  "Cajas a Monitorear", _
                                  "Grupos a Monitorear", _
                                  "Se dispara por tiempo de elaboración", _
                                  "Intervalo entre 1er. y 2o. Tiempo (minutos)", _
                                  "Intervalo entre 2o. y 3er. Tiempo (minutos)", _
                                  "Intervalo entre 3er. y 4o. Tiempo (minutos)", _
                                  "Intervalo entre 4o. y 5o. Tiempo (minutos)", _
                                  "Tolerancia amarillo %", _
                                  "Desplegar Mesa", _
                                  "Desplegar Comanda", _
                                  "Desplegar Mesero", _
                                  "Desplegar Tiempo", _
                                  "Monitorea Mesas Pagadas", _
                                  "Despliega Productos Terminados", _
                                  "Envíar mensaje al cliente", _
                                  "Solo Comandas enviadas", _
                                  "Productos a Monitorear", _
                                  "Comandas con la Misma Altura", _
                                  "No. de Comandas por renglón", _
                                  "Mostrar botón de Inicio de Preparación", _
                                  "Solo Comandas en Preparación", _
                                  "NO mostrar Comandas en Produccion", _
                                  "Monitorear Avisos de Tiempos", _
                                  "Encabezado Compacto", _
                                  "Comandas Terminadas", _
                                  "Retener Comandas Terminadas", _
                                  "Productos Terminados Color Fondo", _
                                  "Productos Terminados Color Texto", _
                                  "Productos Terminados Tamaño Texto", _
                                  "Orden de Comandas"}
        Dim ValoresConf() As String = {"15", _
                                       "-1", _
                                       "-1", _
                                       "", _
                                       "", _
                                       "0", _
                                       "0", _
                                       "0", _
                                       "0", _
                                       "0", _
                                       "0", _
                                       "1", _
                                       "1", _
                                       "1", _
                                       "1", _
                                       "0", _
                                       "1", _
                                       "", _
                                       "0", _
                                       "", _
                                       "1", _
                                       "4", _
                                       "0", _
                                       "0", _
                                       "0", _
                                       "0", _
                                       "0", _
                                       "0", _
                                       "12", _
                                       "#FFFFFF", _
                                       "#008000", _
                                       "14", _
                                       "DESC"}

        ' An empty identifier falls back to the client's IP address, which then keys the settings
        ' rows.
        If WBUUID.Length = 0 Then
            WBUUID = HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
        End If

        Try
            Conf = {"0"}
            da.FillByMaquina(dt, WBUUID)
            ' Defaults are only filled in when the machine has no more rows than known parameters;
            ' each missing IdParametro from 1 to 33, found through the primary key lookup, gets a
            ' new row with its default name and value.
            If dt.Rows.Count <= NombresParamConf.GetUpperBound(0) + 1 Then
                For i = 1 To NombresParamConf.GetUpperBound(0) + 1
                    If dt.FindByMaquinaIdParametro(WBUUID, CShort(i)) Is Nothing Then
                        dr = dt.NewComanderas_ConfiguracionRow
                        dr.Maquina = WBUUID
                        dr.IdParametro = CShort(i)
                        dr.NombreParametro = NombresParamConf(i - 1)
                        dr.Valor = ValoresConf(i - 1)
                        dt.AddComanderas_ConfiguracionRow(dr)
                    End If
                Next
            End If
            ' Writes the newly added default rows, so a first call for a new machine inserts all
            ' 33 settings.
            da.Update(dt)

            ' Each row adds one slot to Conf and stores its value at IdParametro; with 33 rows the
            ' array ends at index 33.
            For Each dr In dt.Rows
                ReDim Preserve Conf(Conf.GetUpperBound(0) + 1)
                Conf(dr.IdParametro) = dr.Valor
            Next

            Return Conf
        Catch ex As Exception
            ' Errors from filling, saving or indexing are swallowed here, and callers receive a
            ' zero-length array instead of an exception.
            Return New String() {}
        End Try

    End Function

End Class
