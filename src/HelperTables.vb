Option Compare Text
''' <summary>
''' Typed tables of the library: the action log (ActionStatus), the special folders (SpecFolder) and
''' the file list handed to JoinFiles (JustFiles).
''' </summary>
Partial Public Class HelperTables
    Inherits DataSet

    ''' <summary>
    ''' Typed table for the action log: one byte-array Icon column followed by four text columns.
    ''' The typed row properties read and write these cells by column name, so renaming a column
    ''' here makes those getters and setters throw.
    ''' </summary>
    Public Class ActionStatusDataTable
        Inherits DataTable
        Public Sub New()
            MyBase.New("ActionStatus")
            Columns.Add("Icon", GetType(Byte()))
            For Each c As String In {"TargetFile", "SourceFile", "FileName", "Status"}
                Columns.Add(c, GetType(String))
            Next
        End Sub
        ''' <summary>
        ''' The cast works only because NewRow builds its row through the NewRowFromBuilder override
        ''' below; without that override this throws InvalidCastException. The row comes back
        ''' detached and must still be added with Rows.Add before it appears in the table.
        ''' </summary>
        Public Function NewActionStatusRow() As ActionStatusRow
            Return CType(NewRow(), ActionStatusRow)
        End Function
        ''' <summary>
        ''' DataTable calls this for every row it creates itself, including NewRow and Rows.Add of a
        ''' value array. As a result, every row the table makes is an ActionStatusRow.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New ActionStatusRow(builder)
        End Function
        ''' <summary>
        ''' Must name the same class that NewRowFromBuilder creates, because DataTable uses this
        ''' type when it builds arrays of its rows.
        ''' </summary>
        Protected Overrides Function GetRowType() As Type
            Return GetType(ActionStatusRow)
        End Function
    End Class

    Public Class ActionStatusRow
        Inherits DataRow
        ''' <summary>
        ''' Friend, so code outside the library gets rows only through the table's NewRow, which
        ''' supplies the builder.
        ''' </summary>
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property Icon() As Byte()
            Get
                ' A DBNull cell reads as Nothing instead of failing the conversion to Byte(). A
                ' new row's cells are DBNull until they are set. Every string getter below follows
                ' the same rule.
                Return If(IsNull("Icon"), Nothing, Me("Icon"))
            End Get
            Set(ByVal value As Byte())
                Me("Icon") = value
            End Set
        End Property
        Public Property TargetFile() As String
            Get
                Return If(IsNull("TargetFile"), Nothing, Me("TargetFile"))
            End Get
            Set(ByVal value As String)
                Me("TargetFile") = value
            End Set
        End Property
        Public Property SourceFile() As String
            Get
                Return If(IsNull("SourceFile"), Nothing, Me("SourceFile"))
            End Get
            Set(ByVal value As String)
                Me("SourceFile") = value
            End Set
        End Property
        Public Property FileName() As String
            Get
                Return If(IsNull("FileName"), Nothing, Me("FileName"))
            End Get
            Set(ByVal value As String)
                Me("FileName") = value
            End Set
        End Property
        Public Property Status() As String
            Get
                Return If(IsNull("Status"), Nothing, Me("Status"))
            End Get
            Set(ByVal value As String)
                Me("Status") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Typed table of special folders. CSIDL and GUID are separate nullable columns, so a row can
    ''' fill either one and leave the other DBNull; the getters below give each a fallback.
    ''' </summary>
    Public Class SpecFolderDataTable
        Inherits DataTable
        Public Sub New()
            MyBase.New("SpecFolder")
            Columns.Add("Icon", GetType(Byte()))
            Columns.Add("DisplayName", GetType(String))
            Columns.Add("Path", GetType(String))
            Columns.Add("CSIDL", GetType(PRIBENIXCommon.SystemCommons.CSIDL))
            Columns.Add("GUID", GetType(Guid))
        End Sub
        Public Function NewSpecFolderRow() As SpecFolderRow
            Return CType(NewRow(), SpecFolderRow)
        End Function
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New SpecFolderRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(SpecFolderRow)
        End Function
    End Class

    Public Class SpecFolderRow
        Inherits DataRow
        ''' <summary>
        ''' Friend, like the action-log row, so rows come only from the table's NewRow.
        ''' </summary>
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property Icon() As Byte()
            Get
                Return If(IsNull("Icon"), Nothing, Me("Icon"))
            End Get
            Set(ByVal value As Byte())
                Me("Icon") = value
            End Set
        End Property
        Public Property DisplayName() As String
            Get
                Return If(IsNull("DisplayName"), Nothing, Me("DisplayName"))
            End Get
            Set(ByVal value As String)
                Me("DisplayName") = value
            End Set
        End Property
        Public Property Path() As String
            Get
                Return If(IsNull("Path"), Nothing, Me("Path"))
            End Get
            Set(ByVal value As String)
                Me("Path") = value
            End Set
        End Property
        ''' <summary>
        ''' Rows of known folders leave it unset: it then reads as CSIDL.NONE.
        ''' </summary>
        Public Property CSIDL() As PRIBENIXCommon.SystemCommons.CSIDL
            Get
                Return If(IsNull("CSIDL"), PRIBENIXCommon.SystemCommons.CSIDL.NONE, Me("CSIDL"))
            End Get
            Set(ByVal value As PRIBENIXCommon.SystemCommons.CSIDL)
                Me("CSIDL") = value
            End Set
        End Property
        Public Property GUID() As Guid
            Get
                ' Guid is a structure, so an unset cell reads as Guid.Empty rather than Nothing,
                ' just as an unset CSIDL reads as CSIDL.NONE.
                Return If(IsNull("GUID"), Guid.Empty, Me("GUID"))
            End Get
            Set(ByVal value As Guid)
                Me("GUID") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Typed table with a single Location column. It has no NewJustFilesRow helper, so a typed row
    ''' comes from casting NewRow(), which works because of the override below.
    ''' </summary>
    Public Class JustFilesDataTable
        Inherits DataTable
        Public Sub New()
            MyBase.New("JustFiles")
            Columns.Add("Location", GetType(String))
        End Sub
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New JustFilesRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(JustFilesRow)
        End Function
    End Class

    ''' <summary>
    ''' Holds one path per row. An unset Location reads as Nothing.
    ''' </summary>
    Public Class JustFilesRow
        Inherits DataRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property Location() As String
            Get
                Return If(IsNull("Location"), Nothing, Me("Location"))
            End Get
            Set(ByVal value As String)
                Me("Location") = value
            End Set
        End Property
    End Class
End Class
