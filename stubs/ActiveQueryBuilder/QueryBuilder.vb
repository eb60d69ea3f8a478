' Stands in for ActiveQueryBuilder 1.x (ActiveDatabaseSoftware.ActiveQueryBuilder): the query
' builder control, its SQL text builder, syntax and metadata providers, as GeODinSqlQueryBuilder
' uses them.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace ActiveDatabaseSoftware.ActiveQueryBuilder

    ''' <summary>
    ''' The query builder: the tables of the connection (left) beside the SQL text it edits.
    ''' </summary>
    Public Class QueryBuilder
        Inherits UserControl

        Private ReadOnly m_Tables As New TreeView With {.Dock = DockStyle.Left, .Width = 200}
        Private ReadOnly m_Sql As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Both}

        ''' <summary>Raised whenever the SQL text changes.</summary>
        Friend Event SQLChanged As EventHandler

        ''' <summary>
        ''' The control holds only a table tree and a plain text box, with no query diagram,
        ''' criteria list or field list as in the ActiveQueryBuilder control.
        ''' </summary>
        Public Sub New()
            Controls.Add(m_Sql)
            Controls.Add(m_Tables)
            AddHandler m_Sql.TextChanged, Sub(s, e) RaiseEvent SQLChanged(Me, EventArgs.Empty)
        End Sub

        Public Property MetadataProvider As BaseMetadataProvider
        Public Property SyntaxProvider As UniversalSyntaxProvider
        Public ReadOnly Property MetadataFilter As New MetadataFilter

        Public Property SQL As String
            Get
                Return m_Sql.Text
            End Get
            Set(value As String)
                m_Sql.Text = value
            End Set
        End Property

        ''' <summary>The query the SQL text holds.</summary>
        Public ReadOnly Property Query As SubQuery
            Get
                Return New SubQuery(SQL)
            End Get
        End Property

        ''' <summary>
        ''' Lists the tables of the provider's connection that pass the filter, each with its columns.
        ''' The table names come from the ODBC catalog (SQLTables: Mono's GetSchema has no ODBC
        ''' metadata), the columns from a schema-only read of each table.
        ''' </summary>
        Public Sub RefreshMetadata()
            m_Tables.Nodes.Clear()
            ' ActiveQueryBuilder reads metadata through the provider class that is set. This
            ' always lists tables through ODBC (odbc32.dll) from the connection's string, whatever
            ' the provider, and asks only for catalog objects of type TABLE, so views do not
            ' appear.
            For Each table In OdbcTables(MetadataProvider.Connection.ConnectionString)
                If Not MetadataFilter.Passes(table.Item1, table.Item2) Then Continue For
                Dim node = m_Tables.Nodes.Add(table.Item2)
                Using cmd = MetadataProvider.Connection.CreateCommand()
                    cmd.CommandText = "SELECT * FROM " & table.Item2 & " WHERE 0=1"
                    Using reader = cmd.ExecuteReader(CommandBehavior.SchemaOnly)
                        For Each row As DataRow In reader.GetSchemaTable().Rows
                            node.Nodes.Add(row("ColumnName").ToString)
                        Next
                    End Using
                End Using
            Next
        End Sub

        ''' <summary>The tables (schema, name) the ODBC catalog lists for a connection string.</summary>
        Private Shared Function OdbcTables(aConnectionString As String) As List(Of Tuple(Of String, String))
            Dim tables As New List(Of Tuple(Of String, String))
            Dim env, dbc, stmt As IntPtr
            Dim outLength As Short
            SQLAllocHandle(1, IntPtr.Zero, env)
            SQLSetEnvAttr(env, 200, New IntPtr(3), 0)
            SQLAllocHandle(2, env, dbc)
            If SQLDriverConnect(dbc, IntPtr.Zero, aConnectionString, -3, Nothing, 0, outLength, 0) >= 0 Then
                SQLAllocHandle(3, dbc, stmt)
                If SQLTables(stmt, Nothing, 0, Nothing, 0, Nothing, 0, "TABLE", -3) >= 0 Then
                    Dim buffer(255) As Byte
                    Dim size As IntPtr
                    While SQLFetch(stmt) = 0
                        ' Columns 2 and 3 of the catalog: TABLE_SCHEM, TABLE_NAME (as text).
                        Dim names(1) As String
                        For i = 0 To 1
                            names(i) = If(SQLGetData(stmt, CUShort(i + 2), 1, buffer, New IntPtr(buffer.Length), size) = 0 AndAlso size.ToInt64 > 0,
                                          System.Text.Encoding.UTF8.GetString(buffer, 0, CInt(size)), "")
                        Next
                        tables.Add(Tuple.Create(names(0), names(1)))
                    End While
                End If
                SQLFreeHandle(3, stmt)
                SQLDisconnect(dbc)
            End If
            SQLFreeHandle(2, dbc)
            SQLFreeHandle(1, env)
            Return tables
        End Function

        Private Declare Function SQLAllocHandle Lib "odbc32.dll" (aType As Short, aInput As IntPtr, ByRef aOutput As IntPtr) As Short
        Private Declare Function SQLSetEnvAttr Lib "odbc32.dll" (aEnv As IntPtr, aAttribute As Integer, aValue As IntPtr, aLength As Integer) As Short
        ' DllImport, not Declare: a Declare passes a String by reference (and Nothing then fails).
        <Runtime.InteropServices.DllImport("odbc32.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi)>
        Private Shared Function SQLDriverConnect(aDbc As IntPtr, aWnd As IntPtr, aIn As String, aInLength As Short, aOut As Byte(), aOutMax As Short, ByRef aOutLength As Short, aCompletion As UShort) As Short
        End Function
        <Runtime.InteropServices.DllImport("odbc32.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi)>
        Private Shared Function SQLTables(aStmt As IntPtr, aCatalog As String, aCatalogLength As Short, aSchema As String, aSchemaLength As Short, aName As String, aNameLength As Short, aType As String, aTypeLength As Short) As Short
        End Function
        Private Declare Function SQLFetch Lib "odbc32.dll" (aStmt As IntPtr) As Short
        Private Declare Function SQLGetData Lib "odbc32.dll" (aStmt As IntPtr, aColumn As UShort, aCType As Short, aBuffer As Byte(), aBufferLength As IntPtr, ByRef aLength As IntPtr) As Short
        Private Declare Function SQLDisconnect Lib "odbc32.dll" (aDbc As IntPtr) As Short
        Private Declare Function SQLFreeHandle Lib "odbc32.dll" (aType As Short, aHandle As IntPtr) As Short

#Region "Appearance (kept, not drawn)"
        ''' <summary>
        ''' These appearance settings are only stored and nothing draws a diagram, so unlike
        ''' ActiveQueryBuilder they change nothing on screen.
        ''' </summary>
        Public ReadOnly Property AddObjectFormOptions As New AddObjectFormOptions
        Public ReadOnly Property CriteriaListOptions As New CriteriaListOptions
        Public ReadOnly Property FieldListOptions As New FieldListOptions
        Public ReadOnly Property MetadataTreeOptions As New TreeOptions
        Public ReadOnly Property QueryStructureTreeOptions As New TreeOptions
        Public Property DiagramObjectColor As Color
        Public Property DiagramObjectFont As Font
        Public Property FocusedDiagramObjectColor As Color
        Public Property ShowTabIcons As Boolean
        Public Property SleepModeText As String
        Public Property SnapSize As Size
        Public Property TreeFont As Font
        Public Property UseAltNames As Boolean
#End Region

    End Class

    ''' <summary>A query: its SQL text and its first SELECT (the text before a UNION).</summary>
    Public Class SubQuery
        Public ReadOnly Property SQL As String

        Public Sub New(aSql As String)
            SQL = aSql
        End Sub

        Public ReadOnly Property FirstSelect As SubQuery
            Get
                ' ActiveQueryBuilder parses the query. Here the first SELECT is just the text
                ' before the first word union in any case, even one inside a quoted string or a
                ' name.
                Return New SubQuery(Regex.Split(SQL, "\bunion\b", RegexOptions.IgnoreCase)(0).Trim)
            End Get
        End Property
    End Class

    ''' <summary>Builds the plain SQL text of its query builder and reports each change.</summary>
    Public Class PlainTextSQLBuilder
        Inherits Component

        Private WithEvents m_QueryBuilder As QueryBuilder

        Public Event SQLUpdated(sender As Object, e As EventArgs)

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property QueryBuilder As QueryBuilder
            Get
                Return m_QueryBuilder
            End Get
            Set(value As QueryBuilder)
                m_QueryBuilder = value
            End Set
        End Property

        Public Property UseAltNames As Boolean

        Public ReadOnly Property SQL As String
            Get
                Return m_QueryBuilder.SQL
            End Get
        End Property

        Private Sub m_QueryBuilder_SQLChanged(sender As Object, e As EventArgs) Handles m_QueryBuilder.SQLChanged
            RaiseEvent SQLUpdated(Me, e)
        End Sub
    End Class

    ''' <summary>SQL syntax of any database.</summary>
    Public Class UniversalSyntaxProvider
        Inherits Component
    End Class

    ''' <summary>Reads the database objects of a connection.</summary>
    Public MustInherit Class BaseMetadataProvider
        Public Property Connection As IDbConnection
    End Class

    Public Class ODBCMetadataProvider
        Inherits BaseMetadataProvider
    End Class

    Public Class OLEDBMetadataProvider
        Inherits BaseMetadataProvider
    End Class

    ''' <summary>Which database objects the builder lists: SQL LIKE masks on name and schema.</summary>
    Public Class MetadataFilter
        Inherits List(Of MetadataFilterItem)

        Public Overloads Function Add() As MetadataFilterItem
            Dim item As New MetadataFilterItem
            Add(item)
            Return item
        End Function

        ''' <summary>An object passes when no excluding item matches it and, if any item includes, one of those matches.</summary>
        Friend Function Passes(aSchema As String, aName As String) As Boolean
            Dim included = FindAll(Function(i) Not i.Exclude)
            Return Not Exists(Function(i) i.Exclude AndAlso i.Matches(aSchema, aName)) AndAlso
                   (included.Count = 0 OrElse included.Exists(Function(i) i.Matches(aSchema, aName)))
        End Function
    End Class

    Public Class MetadataFilterItem
        Public Property Exclude As Boolean
        Public Property ObjectMask As String
        Public Property SchemaMask As String

        Friend Function Matches(aSchema As String, aName As String) As Boolean
            Return LikeMask(aName, ObjectMask) AndAlso LikeMask(aSchema, SchemaMask)
        End Function

        ''' <summary>SQL LIKE: % any text, _ one character; an empty mask matches all.</summary>
        Private Shared Function LikeMask(aText As String, aMask As String) As Boolean
            If String.IsNullOrEmpty(aMask) Then Return True
            Return Regex.IsMatch(aText, "^" & Regex.Escape(aMask).Replace("%", ".*").Replace("_", ".") & "$", RegexOptions.IgnoreCase)
        End Function
    End Class

    Public Class AddObjectFormOptions
        Public Property MinimumSize As Size
    End Class

    Public Class CriteriaListOptions
        Public Property CriteriaListFont As Font
    End Class

    Public Class FieldListOptions
        Public ReadOnly Property DescriptionColumnOptions As New ColumnOptions
        Public ReadOnly Property MarkColumnOptions As New ColumnOptions
        Public ReadOnly Property NameColumnOptions As New ColumnOptions
        Public ReadOnly Property TypeColumnOptions As New ColumnOptions
    End Class

    Public Class ColumnOptions
        Public Property Color As Color
        Public Property PKColor As Color
        Public Property PKIcon As Image
    End Class

    Public Class TreeOptions
        Public Property ImageList As ImageList
        Public Property ProceduresNodeText As String
        Public Property SynonymsNodeText As String
        Public Property TablesNodeText As String
        Public Property TreeWidth As Integer
        Public Property TreeVisible As Boolean
        Public Property ViewsNodeText As String
    End Class

End Namespace
