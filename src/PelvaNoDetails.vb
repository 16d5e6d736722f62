''' <summary>
''' The add-in details file: one table, "Add-in", whose rows give each add-in's strings.
''' </summary>
Public Class PelvaNoDetails
    Inherits DataSet

    ''' <summary>
    ''' This is the set's only table; adding it in the constructor lets XML read into the set fill
    ''' its rows.
    ''' </summary>
    Public ReadOnly _Add_in As New _Add_inDataTable

    Public Sub New()
        ' This matches the <PelvaNoDetails> root element that the tests write into details.xml.
        DataSetName = "PelvaNoDetails"
        Tables.Add(_Add_in)
    End Sub

    Public Class _Add_inDataTable
        Inherits DataTable
        Implements IEnumerable

        Public Sub New()
            ' The table name equals the <Add-in> element name, so each such element becomes one
            ' row.
            MyBase.New("Add-in")
            Dim sColumn As String
            ' Column names must match element names exactly, cmdLineAgrsInstall included; an
            ' element missing from an <Add-in> leaves its column DBNull.
            For Each sColumn In New String() {"name", "description", "regInstallProofKey", _
                    "cmdlineProgInstall", "cmdLineAgrsInstall", "cmdlineProgUninstall", _
                    "cmdLineAgrsUninstall"}
                Columns.Add(sColumn, GetType(String))
            Next sColumn
        End Sub

        ''' <summary>
        ''' This lets callers use For Each over the table itself, yielding its rows in order.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Rows.GetEnumerator()
        End Function

        ''' <summary>
        ''' Together with NewRowFromBuilder, this makes every row the table creates, XML-loaded ones
        ''' included, a _Add_inRow, so a cast reaches the typed properties.
        ''' </summary>
        Protected Overrides Function GetRowType() As Type
            Return GetType(_Add_inRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New _Add_inRow(builder)
        End Function
    End Class

    Public Class _Add_inRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ' Nothing for an element the file leaves out.
        Private Function GetValue(ByVal sColumn As String) As String
            ' Checking IsNull first avoids converting DBNull to String, which throws
            ' InvalidCastException.
            If IsNull(sColumn) Then Return Nothing
            Return Item(sColumn)
        End Function

        ''' <summary>
        ''' Each property reads its column through GetValue, so any of them is Nothing when its
        ''' element is absent.
        ''' </summary>
        Public ReadOnly Property name() As String
            Get
                Return GetValue("name")
            End Get
        End Property

        Public ReadOnly Property description() As String
            Get
                Return GetValue("description")
            End Get
        End Property

        Public ReadOnly Property regInstallProofKey() As String
            Get
                Return GetValue("regInstallProofKey")
            End Get
        End Property

        Public ReadOnly Property cmdlineProgInstall() As String
            Get
                Return GetValue("cmdlineProgInstall")
            End Get
        End Property

        Public ReadOnly Property cmdLineAgrsInstall() As String
            Get
                Return GetValue("cmdLineAgrsInstall")
            End Get
        End Property

        Public ReadOnly Property cmdlineProgUninstall() As String
            Get
                Return GetValue("cmdlineProgUninstall")
            End Get
        End Property

        Public ReadOnly Property cmdLineAgrsUninstall() As String
            Get
                Return GetValue("cmdLineAgrsUninstall")
            End Get
        End Property
    End Class
End Class
