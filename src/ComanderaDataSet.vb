Imports System.Data.OleDb
Imports System.Reflection

''' <summary>
''' Typed tables of the point-of-sale database, with only the members that the pages call.
''' </summary>
Partial Public Class ComanderaDataSet
    Inherits DataSet

    ''' <summary>
    ''' Base of the typed tables: the columns go as name and type pairs, and each row is built as T.
    ''' </summary>
    Public MustInherit Class TablaTipada(Of T As DataRow)
        Inherits TypedTableBase(Of T)

        ''' <summary>
        ''' Columns arrive as alternating name and type. For example, ("Mesas", "IdMesa",
        ''' GetType(Integer), "Mesa", GetType(String)) gives the table Mesas an Integer IdMesa and a
        ''' String Mesa. An odd count makes columnas(i + 1) run past the end and throw, and a value
        ''' that is not a Type in an odd slot fails the cast.
        ''' </summary>
        Protected Sub New(nombre As String, ParamArray columnas() As Object)
            TableName = nombre
            For i As Integer = 0 To columnas.Length - 1 Step 2
                Columns.Add(CStr(columnas(i)), CType(columnas(i + 1), Type))
            Next
        End Sub

        ''' <summary>
        ''' The DataTable asks this for each row it creates, including those from NewRow. The row
        ''' classes keep their DataRowBuilder constructor Friend, so the lookup must include
        ''' non-public constructors. A T without such a constructor fails here at run time, not at
        ''' compile time.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return CType(Activator.CreateInstance(GetType(T), BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, New Object() {builder}, Nothing), DataRow)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(T)
        End Function
    End Class

    ''' <summary>
    ''' No primary key is set, so rows of this table can't be looked up with Rows.Find;
    ''' MesasTableAdapter.FillByMesasAbiertas fills it.
    ''' </summary>
    Public Class MesasDataTable
        Inherits TablaTipada(Of MesasRow)
        Public Sub New()
            MyBase.New("Mesas", "IdMesa", GetType(Integer), "Mesa", GetType(String))
        End Sub
    End Class

    Public Class MesasRow
        Inherits DataRow
        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public ReadOnly Property IdMesa As Integer
            Get
                ' CInt throws InvalidCastException on a DBNull IdMesa, while the String properties
                ' that use ToString give an empty string for DBNull.
                Return CInt(Me("IdMesa"))
            End Get
        End Property
        Public ReadOnly Property Mesa As String
            Get
                Return Me("Mesa").ToString()
            End Get
        End Property
    End Class

    Public Class Comanderas_ConfiguracionDataTable
        Inherits TablaTipada(Of Comanderas_ConfiguracionRow)
        Public Sub New()
            MyBase.New("Comanderas_Configuracion", "Maquina", GetType(String), "IdParametro", GetType(Short), "NombreParametro", GetType(String), "Valor", GetType(String))
            ' The key is the pair Maquina and IdParametro, so each machine has at most one row per
            ' parameter. Adding a second row with the same pair throws ConstraintException, and
            ' FindByMaquinaIdParametro relies on this key.
            PrimaryKey = New DataColumn() {Columns("Maquina"), Columns("IdParametro")}
        End Sub

        Public Function FindByMaquinaIdParametro(Maquina As String, IdParametro As Short) As Comanderas_ConfiguracionRow
            ' Values go in the key's column order, machine then parameter. A pair not in the table
            ' returns Nothing, for example FindByMaquinaIdParametro(m, 5) before any parameter 5
            ' row for m is loaded or added.
            Return CType(Rows.Find(New Object() {Maquina, IdParametro}), Comanderas_ConfiguracionRow)
        End Function

        Public Function NewComanderas_ConfiguracionRow() As Comanderas_ConfiguracionRow
            ' NewRow goes through NewRowFromBuilder, so the cast holds. The row stays detached,
            ' and Update does not see it until AddComanderas_ConfiguracionRow puts it in Rows.
            Return CType(NewRow(), Comanderas_ConfiguracionRow)
        End Function

        Public Sub AddComanderas_ConfiguracionRow(row As Comanderas_ConfiguracionRow)
            ' Adding marks the row Added, which the adapter's Update turns into an INSERT; a key
            ' pair already in the table throws ConstraintException here.
            Rows.Add(row)
        End Sub
    End Class

    Public Class Comanderas_ConfiguracionRow
        Inherits DataRow
        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property Maquina As String
            Get
                ' CStr throws InvalidCastException on DBNull, so a row with a null Maquina or
                ' NombreParametro can't be read this way, while a null Valor reads as an empty
                ' string.
                Return CStr(Me("Maquina"))
            End Get
            Set(value As String)
                ' Setting any column of a loaded row marks it Modified. The adapter's Update
                ' writes only Valor and finds the database row by the current Maquina and
                ' IdParametro, so changes to the key or to NombreParametro are not stored.
                Me("Maquina") = value
            End Set
        End Property
        Public Property IdParametro As Short
            Get
                Return CShort(Me("IdParametro"))
            End Get
            Set(value As Short)
                Me("IdParametro") = value
            End Set
        End Property
        Public Property NombreParametro As String
            Get
                Return CStr(Me("NombreParametro"))
            End Get
            Set(value As String)
                Me("NombreParametro") = value
            End Set
        End Property
        Public Property Valor As String
            Get
                Return Me("Valor").ToString()
            End Get
            Set(value As String)
                ' Setting Valor on a loaded row marks it Modified, which Update turns into an
                ' UPDATE of that machine and parameter.
                Me("Valor") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' CajasTableAdapter.Fill loads every row of Cajas into it, in the order the database returns
    ''' them.
    ''' </summary>
    Public Class CajasDataTable
        Inherits TablaTipada(Of CajasRow)
        Public Sub New()
            MyBase.New("Cajas", "IdCaja", GetType(Integer), "Descripcion", GetType(String))
        End Sub
    End Class

    Public Class CajasRow
        Inherits DataRow
        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public ReadOnly Property IdCaja As Integer
            Get
                Return CInt(Me("IdCaja"))
            End Get
        End Property
        Public ReadOnly Property Descripcion As String
            Get
                Return Me("Descripcion").ToString()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Filled by GrupoProductosTableAdapter.FillByOrdenado, sorted by NomGrupo.
    ''' </summary>
    Public Class GrupoProductosDataTable
        Inherits TablaTipada(Of GrupoProductosRow)
        Public Sub New()
            MyBase.New("GrupoProductos", "IdGrupo", GetType(Integer), "NomGrupo", GetType(String))
        End Sub
    End Class

    Public Class GrupoProductosRow
        Inherits DataRow
        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public ReadOnly Property IdGrupo As Integer
            Get
                Return CInt(Me("IdGrupo"))
            End Get
        End Property
        Public ReadOnly Property NomGrupo As String
            Get
                Return Me("NomGrupo").ToString()
            End Get
        End Property
    End Class

    Public Class productosDataTable
        Inherits TablaTipada(Of productosRow)
        Public Sub New()
            MyBase.New("productos", "IdProducto", GetType(Integer), "NomProducto", GetType(String), "IdGrupo", GetType(Integer), "OrdenEnPantalla", GetType(Integer))
        End Sub
    End Class

    Public Class productosRow
        Inherits DataRow
        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public ReadOnly Property IdProducto As Integer
            Get
                Return CInt(Me("IdProducto"))
            End Get
        End Property
        Public ReadOnly Property NomProducto As String
            Get
                Return Me("NomProducto").ToString()
            End Get
        End Property
        Public ReadOnly Property IdGrupo As Integer
            Get
                Return CInt(Me("IdGrupo"))
            End Get
        End Property
        ''' <summary>
        ''' This column is computed by the adapter, not read from Productos. FillByActivos sets it
        ''' to 1 for products listed in Comanderas_ProductosNoMonitoreados and 0 otherwise, and
        ''' FillByGrupoNoTotal always sets it to 0.
        ''' </summary>
        Public ReadOnly Property OrdenEnPantalla As Integer
            Get
                Return CInt(Me("OrdenEnPantalla"))
            End Get
        End Property
    End Class

    Public Class Comanderas_Configuracion_TipoDataTable
        Inherits TablaTipada(Of Comanderas_Configuracion_TipoRow)
        Public Sub New()
            ' Holds names only: FillByNombres loads one row per distinct Nombre, while InsertQuery
            ' stores one database row per name and parameter.
            MyBase.New("Comanderas_Configuracion_Tipo", "Nombre", GetType(String))
        End Sub
    End Class

    Public Class Comanderas_Configuracion_TipoRow
        Inherits DataRow
        Friend Sub New(rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public ReadOnly Property Nombre As String
            Get
                Return CStr(Me("Nombre"))
            End Get
        End Property
    End Class

End Class

Namespace ComanderaDataSetTableAdapters

    ''' <summary>
    ''' Base of the TableAdapters: an OLE DB connection (the pages set its connection string) and
    ''' the SQL with ? parameters, given in order.
    ''' </summary>
    Public MustInherit Class TableAdapterBase
        ''' <summary>
        ''' Each adapter instance builds its own connection when it is created, putting the OLE DB
        ''' provider in front of the stored setting. Replacing Connection or its ConnectionString
        ''' affects only that adapter.
        ''' </summary>
        Public Property Connection As New OleDbConnection With {.ConnectionString = "Provider=SQLOLEDB;" & My.Settings.InfocajaConnectionString}

        ''' <summary>
        ''' Every parameter is named "?" and bound by position, so valores must follow the order of
        ''' the ? marks in sql. For example, Escalar(sql, IdMesa, NumComanda) binds IdMesa to the
        ''' first mark.
        ''' </summary>
        Private Function Comando(sql As String, valores() As Object) As OleDbCommand
            Dim cmd As New OleDbCommand With {.CommandText = sql, .Connection = Connection}
            For Each valor As Object In valores
                cmd.Parameters.AddWithValue("?", valor)
            Next
            Return cmd
        End Function

        Protected Function Llena(tabla As DataTable, sql As String, ParamArray valores() As Object) As Integer
            Try
                ' Open comes before Clear, so a connection that fails to open leaves the table's
                ' old rows in place. Open throws if the connection is already open, so calls on
                ' one adapter must not overlap.
                Connection.Open()
                ' Without this, filling the same table twice would stack the new rows on the old.
                ' The returned count is what Fill added, 0 for an empty result.
                tabla.Clear()
                Return New OleDbDataAdapter(Comando(sql, valores)).Fill(tabla)
            Finally
                ' Close runs even when the query throws, so the next call finds the connection
                ' closed and can open it.
                Connection.Close()
            End Try
        End Function

        Protected Function Escalar(sql As String, ParamArray valores() As Object) As Object
            Try
                Connection.Open()
                ' ExecuteScalar gives the first column of the first row, and Nothing when the
                ' query returns no rows.
                Return Comando(sql, valores).ExecuteScalar()
            Finally
                Connection.Close()
            End Try
        End Function

        Protected Function Ejecuta(sql As String, ParamArray valores() As Object) As Integer
            Try
                Connection.Open()
                ' Returns the number of rows the statement affected.
                Return Comando(sql, valores).ExecuteNonQuery()
            Finally
                Connection.Close()
            End Try
        End Function
    End Class

    Public Class MesasTableAdapter
        Inherits TableAdapterBase
        Public Function FillByMesasAbiertas(dataTable As ComanderaDataSet.MesasDataTable) As Integer
            ' StatusMesa <> 0 also drops rows whose StatusMesa is NULL, because the comparison is
            ' then unknown.
            Return Llena(dataTable, "SELECT IdMesa, Mesa FROM Mesas WHERE StatusMesa <> 0 ORDER BY Mesa")
        End Function
    End Class

    Public Class Comanderas_ComandasTerminadasTableAdapter
        Inherits TableAdapterBase
        Public Function ScalarQueryComandaTerminada(IdMesa As Integer, NumComanda As Integer) As Integer
            ' COUNT(*) always returns one row with a number, so the cast holds. Any value above 0
            ' means Comanderas_ComandasTerminadas has a row with that IdMesa and NumComanda.
            Return CInt(Escalar("SELECT COUNT(*) FROM Comanderas_ComandasTerminadas WHERE IdMesa = ? AND NumComanda = ?", IdMesa, NumComanda))
        End Function
    End Class

    Public Class Comanderas_ProductosListosTableAdapter
        Inherits TableAdapterBase
        Public Function InsertQueryPorIdComanda(IdComanda As Integer) As Integer
            ' Inserts one row per matching Comandas row, stamped with the database server's
            ' GETDATE(). No match inserts nothing and returns 0.
            Return Ejecuta("INSERT INTO Comanderas_ProductosListos (IdComanda, Listo) SELECT IdComanda, GETDATE() FROM Comandas WHERE IdComanda = ?", IdComanda)
        End Function

        Public Function InsertQueryPorNumComanda(NumComanda As Integer) As Integer
            ' NumComanda may match several Comandas rows and each gets its own row, so the
            ' returned count can exceed 1.
            Return Ejecuta("INSERT INTO Comanderas_ProductosListos (IdComanda, Listo) SELECT IdComanda, GETDATE() FROM Comandas WHERE NumComanda = ?", NumComanda)
        End Function
    End Class

    Public Class Comanderas_ConfiguracionTableAdapter
        Inherits TableAdapterBase
        Public Function FillByMaquina(dataTable As ComanderaDataSet.Comanderas_ConfiguracionDataTable, Maquina As String) As Integer
            Return Llena(dataTable, "SELECT Maquina, IdParametro, NombreParametro, Valor FROM Comanderas_Configuracion WHERE Maquina = ? ORDER BY IdParametro", Maquina)
        End Function

        ''' <summary>Inserts the added rows and writes the Valor of the modified ones.</summary>
        Public Function Update(dataTable As ComanderaDataSet.Comanderas_ConfiguracionDataTable) As Integer
            ' Rows are sent one statement at a time, each opening and closing the connection, with
            ' no transaction. If one fails, the earlier ones stay stored, the exception skips
            ' AcceptChanges and every row keeps its state. Unchanged and Deleted rows send
            ' nothing.
            Dim cuantos As Integer = 0
            For Each dr As ComanderaDataSet.Comanderas_ConfiguracionRow In dataTable.Rows
                If dr.RowState = DataRowState.Added Then
                    cuantos += Ejecuta("INSERT INTO Comanderas_Configuracion (Maquina, IdParametro, NombreParametro, Valor) VALUES (?, ?, ?, ?)", dr.Maquina, dr.IdParametro, dr.NombreParametro, dr.Valor)
                ElseIf dr.RowState = DataRowState.Modified Then
                    cuantos += Ejecuta("UPDATE Comanderas_Configuracion SET Valor = ? WHERE Maquina = ? AND IdParametro = ?", dr.Valor, dr.Maquina, dr.IdParametro)
                End If
            Next
            ' AcceptChanges makes every row Unchanged, so a second Update sends nothing. It also
            ' removes rows marked Deleted from the table without any DELETE reaching the database.
            dataTable.AcceptChanges()
            Return cuantos
        End Function
    End Class

    Public Class CajasTableAdapter
        Inherits TableAdapterBase
        Public Function Fill(dataTable As ComanderaDataSet.CajasDataTable) As Integer
            Return Llena(dataTable, "SELECT IdCaja, Descripcion FROM Cajas")
        End Function
    End Class

    Public Class GrupoProductosTableAdapter
        Inherits TableAdapterBase
        Public Function FillByOrdenado(dataTable As ComanderaDataSet.GrupoProductosDataTable) As Integer
            Return Llena(dataTable, "SELECT IdGrupo, NomGrupo FROM GrupoProductos ORDER BY NomGrupo")
        End Function
    End Class

    Public Class productosTableAdapter
        Inherits TableAdapterBase
        Public Function FillByActivos(dataTable As ComanderaDataSet.productosDataTable) As Integer
            ' The LEFT JOIN keeps every active product, and the CASE gives 1 when the product also
            ' appears in Comanderas_ProductosNoMonitoreados. A product listed there twice comes
            ' back twice. A NULL Inactivo counts as active.
            Return Llena(dataTable, "SELECT P.IdProducto, P.NomProducto, P.IdGrupo, CASE WHEN N.IdProducto IS NULL THEN 0 ELSE 1 END AS OrdenEnPantalla " &
                         "FROM Productos P LEFT JOIN Comanderas_ProductosNoMonitoreados N ON P.IdProducto = N.IdProducto " &
                         "WHERE (P.Inactivo = 0 OR P.Inactivo IS NULL) ORDER BY P.NomProducto")
        End Function

        ''' <summary>The active products whose group is not monitored whole by the machine (its parameter 5, "[id][id]...").</summary>
        Public Function FillByGrupoNoTotal(dataTable As ComanderaDataSet.productosDataTable, Maquina As String, Maquina1 As String) As Integer
            ' The machine's parameter 5 holds group ids in brackets, and CHARINDEX looks for '[' +
            ' IdGrupo + ']'. With Valor '[17][3]', group 3 finds '[3]' and is left out, while
            ' group 1 looks for '[1]', finds nothing and stays; the brackets keep 1 from matching
            ' 17. With no parameter 5 row, or a NULL Valor, every active product is returned. Two
            ' subqueries read the machine name, hence Maquina and Maquina1, bound in that order.
            Return Llena(dataTable, "SELECT IdProducto, NomProducto, IdGrupo, 0 AS OrdenEnPantalla FROM Productos " &
                         "WHERE (Inactivo = 0 OR Inactivo IS NULL) AND ((SELECT Valor FROM Comanderas_Configuracion WHERE Maquina = ? AND IdParametro = 5) IS NULL " &
                         "OR CHARINDEX('[' + CAST(IdGrupo AS varchar(10)) + ']', (SELECT Valor FROM Comanderas_Configuracion WHERE Maquina = ? AND IdParametro = 5)) = 0) " &
                         "ORDER BY NomProducto", Maquina, Maquina1)
        End Function
    End Class

    Public Class Comanderas_Configuracion_TipoTableAdapter
        Inherits TableAdapterBase
        Public Function FillByNombres(dataTable As ComanderaDataSet.Comanderas_Configuracion_TipoDataTable) As Integer
            ' DISTINCT collapses the one row per parameter that InsertQuery writes for each name.
            Return Llena(dataTable, "SELECT DISTINCT Nombre FROM Comanderas_Configuracion_Tipo ORDER BY Nombre")
        End Function

        Public Function ScalarQueryExiste(Nombre As String) As Integer
            ' Counts the parameter rows stored under Nombre; 0 means that name has none.
            Return CInt(Escalar("SELECT COUNT(*) FROM Comanderas_Configuracion_Tipo WHERE Nombre = ?", Nombre))
        End Function

        Public Function InsertQuery(Nombre As String, Maquina As String) As Integer
            ' Copies every configuration row of Maquina under the new Nombre, one per parameter.
            ' The first ? sits in the SELECT list, so Nombre is bound before Maquina. A machine
            ' with no rows copies nothing and returns 0.
            Return Ejecuta("INSERT INTO Comanderas_Configuracion_Tipo (Nombre, IdParametro, NombreParametro, Valor) " &
                           "SELECT ?, IdParametro, NombreParametro, Valor FROM Comanderas_Configuracion WHERE Maquina = ?", Nombre, Maquina)
        End Function

        Public Function UpdateQuery(Maquina As String, Nombre As String) As Integer
            ' Writes the machine's current Valor into the rows of Nombre that have the same
            ' IdParametro. Parameters the machine has but Nombre lacks are not added.
            ' UpdateQueryDesdeConfTipo copies the other way and takes its arguments in the
            ' opposite order.
            Return Ejecuta("UPDATE Comanderas_Configuracion_Tipo SET Valor = C.Valor FROM Comanderas_Configuracion C " &
                           "WHERE C.Maquina = ? AND Comanderas_Configuracion_Tipo.Nombre = ? AND C.IdParametro = Comanderas_Configuracion_Tipo.IdParametro", Maquina, Nombre)
        End Function

        Public Function UpdateQueryDesdeConfTipo(Nombre As String, Maquina As String) As Integer
            ' Overwrites the machine's Valor with the stored one for each IdParametro that both
            ' sides have; rows missing on either side are left untouched.
            Return Ejecuta("UPDATE Comanderas_Configuracion SET Valor = T.Valor FROM Comanderas_Configuracion_Tipo T " &
                           "WHERE T.Nombre = ? AND Comanderas_Configuracion.Maquina = ? AND T.IdParametro = Comanderas_Configuracion.IdParametro", Nombre, Maquina)
        End Function
    End Class

End Namespace
