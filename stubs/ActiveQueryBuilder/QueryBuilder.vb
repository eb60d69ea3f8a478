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

        Private ReadOnly m_Tables As New ListBox With {.Dock = DockStyle.Left, .Width = 200}
        Private ReadOnly m_Sql As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Both}

        ''' <summary>Raised whenever the SQL text changes.</summary>
        Friend Event SQLChanged As EventHandler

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
        ''' Lists the tables of the provider's connection that pass the filter. A driver without
        ''' schema information (Mono's ODBC) leaves the list empty.
        ''' </summary>
        Public Sub RefreshMetadata()
            m_Tables.Items.Clear()
            Try
                For Each row As DataRow In DirectCast(MetadataProvider.Connection, DbConnection).GetSchema("Tables").Rows
                    ' ODBC names the schema column TABLE_SCHEM, OLE DB TABLE_SCHEMA.
                    Dim schema = row(If(row.Table.Columns.Contains("TABLE_SCHEM"), "TABLE_SCHEM", "TABLE_SCHEMA")).ToString
                    If MetadataFilter.Passes(schema, row("TABLE_NAME").ToString) Then m_Tables.Items.Add(row("TABLE_NAME"))
                Next
            Catch ex As Exception When TypeOf ex Is NotImplementedException OrElse TypeOf ex Is NotSupportedException
            End Try
        End Sub

#Region "Appearance (kept, not drawn)"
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
