' The data set of a details file: a <SILConvertersInstallerDetails> element holding one
' <Add-in> element per add-in, with the columns below as its child elements.
Public Class SILConvertersInstallerDetails
    Inherits DataSet

    ''' <summary>
    ''' The only table in the set; adding it in the constructor, before any ReadXml, lets
    ''' &lt;Add-in&gt; elements load into it by table and column name.
    ''' </summary>
    Public ReadOnly _Add_in As _Add_inDataTable = New _Add_inDataTable

    Public Sub New()
        ' As the data set name, this becomes the root element that WriteXml writes.
        DataSetName = "SILConvertersInstallerDetails"
        Tables.Add(_Add_in)
    End Sub

    Public Class _Add_inDataTable
        Inherits TypedTableBase(Of _Add_inRow)

        Public Sub New()
            TableName = "Add-in"
            For Each sColumn As String In New String() {"name", "description", "regInstallProofKey", _
                "cmdlineProgInstall", "cmdLineAgrsInstall", "cmdlineProgUninstall", "cmdLineAgrsUninstall"}
                ' Columns.Add with only a name creates a String column, so each value read from
                ' XML is kept as text.
                Columns.Add(sColumn)
            Next
        End Sub

        ''' <summary>
        ''' Makes every row this table creates, including those ReadXml adds, an _Add_inRow, so
        ''' callers can cast rows to reach the typed properties.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New _Add_inRow(builder)
        End Function
    End Class

    ' A missing element reads as Nothing, and missing arguments as none ("").
    Public Class _Add_inRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property name As String
            Get
                ' A field with no value holds DBNull.Value, and TryCast turns that into Nothing
                ' where a direct cast would throw.
                Return TryCast(Me("name"), String)
            End Get
        End Property

        Public ReadOnly Property description As String
            Get
                Return TryCast(Me("description"), String)
            End Get
        End Property

        Public ReadOnly Property regInstallProofKey As String
            Get
                Return TryCast(Me("regInstallProofKey"), String)
            End Get
        End Property

        Public ReadOnly Property cmdlineProgInstall As String
            Get
                Return TryCast(Me("cmdlineProgInstall"), String)
            End Get
        End Property

        Public ReadOnly Property cmdLineAgrsInstall As String
            Get
                ' The two-argument If returns "" only when the TryCast result is Nothing, so a
                ' present value comes back unchanged.
                Return If(TryCast(Me("cmdLineAgrsInstall"), String), "")
            End Get
        End Property

        Public ReadOnly Property cmdlineProgUninstall As String
            Get
                Return TryCast(Me("cmdlineProgUninstall"), String)
            End Get
        End Property

        Public ReadOnly Property cmdLineAgrsUninstall As String
            Get
                Return If(TryCast(Me("cmdLineAgrsUninstall"), String), "")
            End Get
        End Property
    End Class
End Class
