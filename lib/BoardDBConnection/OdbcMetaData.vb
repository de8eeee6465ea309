' Patches ODBC schema support when a connection opens. OnStateChange is hooked to each ODBC
' connection the factory makes and runs on open. Only if System.Data carries no OdbcMetaData.xml
' resource does it reach by reflection into the connection's pool group, where it installs an
' OdbcMetaDataFactory built from the XML that Description writes. Connections sharing a pool group
' share that factory, so once it is set, later openings return early.
Imports System.Data.Odbc
Imports System.IO
Imports System.Reflection

Namespace Global.BoardDBConnection

    ''' <summary>
    ''' GetSchema on an ODBC connection needs the description of its schema collections that the
    ''' framework's System.Data carries as a resource. Where the runtime lacks it (Mono), this
    ''' gives an opened connection a description of the collections that the engine asks for, so
    ''' that Tables, Views and Columns come from the driver's catalog functions as elsewhere.
    ''' </summary>
    Friend NotInheritable Class OdbcMetaData

        ''' <summary>
        ''' Both visibilities are included, so the internal PoolGroup and MetaDataFactory members
        ''' and the non-public factory constructor are found.
        ''' </summary>
        Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

        Private Sub New()
        End Sub

        ''' <summary>StateChange handler of a factory's ODBC connection.</summary>
        Public Shared Sub OnStateChange(ByVal sender As Object, ByVal e As StateChangeEventArgs)
            ' Only the change to Open matters; the pool group and the server version are read from
            ' an open connection.
            If e.CurrentState <> ConnectionState.Open Then Return
            Dim Connection As OdbcConnection = TryCast(sender, OdbcConnection)
            If Connection Is Nothing Then Return
            Dim Framework As Assembly = GetType(OdbcConnection).Assembly
            ' When the resource is present the framework builds its own metadata factory and
            ' nothing is changed.
            If Framework.GetManifestResourceNames().Any(Function(n) n.EndsWith("OdbcMetaData.xml", StringComparison.Ordinal)) Then Return
            Dim PoolGroupInfo As PropertyInfo = GetType(OdbcConnection).GetProperty("PoolGroup", Hidden)
            Dim FactoryType As Type = Framework.GetType("System.Data.Odbc.OdbcMetaDataFactory")
            ' If a member is missing the runtime is laid out differently, and the connection is
            ' left as it is rather than failing.
            If PoolGroupInfo Is Nothing OrElse FactoryType Is Nothing Then Return
            Dim PoolGroup As Object = PoolGroupInfo.GetValue(Connection, Nothing)
            Dim FactoryInfo As PropertyInfo = If(PoolGroup Is Nothing, Nothing, PoolGroup.GetType().GetProperty("MetaDataFactory", Hidden))
            ' A factory already in place, whether the runtime's own or one set on an earlier
            ' opening, is kept.
            If FactoryInfo Is Nothing OrElse FactoryInfo.GetValue(PoolGroup, Nothing) IsNot Nothing Then Return
            Dim Version As String = Connection.ServerVersion
            ' The constructor gets the XML stream, the server version twice and the connection;
            ' the version the driver reports fills both version arguments.
            Dim Factory As Object = Activator.CreateInstance(FactoryType, Hidden, Nothing, New Object() {Description(), Version, Version, Connection}, Nothing)
            FactoryInfo.SetValue(PoolGroup, Factory, Nothing)
        End Sub

        ''' <summary>The collections, with their restrictions (catalog, schema, table, column).</summary>
        Private Shared Function Description() As Stream
            Dim MetaData As New DataSet("MetaData")
            Dim Collections As DataTable = MetaData.Tables.Add("MetaDataCollections")
            Collections.Columns.Add("CollectionName", GetType(String))
            Collections.Columns.Add("NumberOfRestrictions", GetType(Integer))
            Collections.Columns.Add("NumberOfIdentifierParts", GetType(Integer))
            Collections.Columns.Add("PopulationMechanism", GetType(String))
            Collections.Columns.Add("PopulationString", GetType(String))
            Collections.Rows.Add("MetaDataCollections", 0, 0, "DataTable", "MetaDataCollections")
            Collections.Rows.Add("Restrictions", 0, 0, "DataTable", "Restrictions")
            ' PrepareCollection leaves these three collections to the factory itself. The
            ' restriction counts, three for Tables and Views and four for Columns, match the
            ' restriction rows added below.
            Collections.Rows.Add("Tables", 3, 3, "PrepareCollection", Nothing)
            Collections.Rows.Add("Views", 3, 3, "PrepareCollection", Nothing)
            Collections.Rows.Add("Columns", 4, 4, "PrepareCollection", Nothing)
            Dim Restrictions As DataTable = MetaData.Tables.Add("Restrictions")
            Restrictions.Columns.Add("CollectionName", GetType(String))
            Restrictions.Columns.Add("RestrictionName", GetType(String))
            Restrictions.Columns.Add("RestrictionDefault", GetType(String))
            Restrictions.Columns.Add("RestrictionNumber", GetType(Integer))
            ' Restriction numbers give the position in GetSchema's restriction array: catalog 1,
            ' schema 2, table 3, and 4 for the column name. So GetSchema("Columns", {Nothing,
            ' Nothing, "ORDERS"}) filters by table only.
            For Each Collection As String In {"Tables", "Views", "Columns"}
                Restrictions.Rows.Add(Collection, "Catalog", "TABLE_CAT", 1)
                Restrictions.Rows.Add(Collection, "Schema", "TABLE_SCHEM", 2)
                Restrictions.Rows.Add(Collection, "Table", "TABLE_NAME", 3)
            Next
            Restrictions.Rows.Add("Columns", "Column", "COLUMN_NAME", 4)
            Dim Xml As New MemoryStream
            ' The schema is written too, so the reader gets the Integer columns typed. The
            ' position goes back to 0 so reading starts at the top.
            MetaData.WriteXml(Xml, XmlWriteMode.WriteSchema)
            Xml.Position = 0
            Return Xml
        End Function

    End Class

End Namespace
