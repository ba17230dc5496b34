''' <summary>
''' Configuración por usuario: una tabla Information con un valor de cada tipo por Owner y
''' PropertyName.
''' </summary>
Public Class UserConfiguration
    Inherits DataSet

    ''' <summary>
    ''' Created with the data set and added to Tables in the constructor, so this field is the same
    ''' table the data set holds, and ReadOnly keeps it from being replaced.
    ''' </summary>
    Public ReadOnly Information As New InformationDataTable

    Public Sub New()
        DataSetName = "UserConfiguration"
        Tables.Add(Information)
    End Sub

    ''' <summary>
    ''' Typed table. GetRowType and NewRowFromBuilder make NewRow build InformationRow objects,
    ''' which is why the CType casts in FindByOwnerPropertyName and AddInformationRow succeed.
    ''' </summary>
    Public Class InformationDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("Information")
            Columns.Add("Id", GetType(Integer))
            Columns.Add("Owner", GetType(String))
            Columns.Add("PropertyName", GetType(String))
            Columns.Add("NumericValue", GetType(Double))
            Columns.Add("DateValue", GetType(Date))
            Columns.Add("StringValue", GetType(String))
            Columns.Add("BooleanValue", GetType(Boolean))
            ' The key is Owner plus PropertyName, not Id. Rows.Find searches by this pair, and
            ' adding a second row with the same pair throws ConstraintException, so each pair has
            ' at most one row while Id may repeat.
            PrimaryKey = New DataColumn() {Columns("Owner"), Columns("PropertyName")}
        End Sub

        Public Function FindByOwnerPropertyName(ByVal owner As String, ByVal propertyName As String) As InformationRow
            ' The values go in PrimaryKey order, owner first. When no row matches, Find returns
            ' Nothing, and the cast passes Nothing through to the caller.
            Return CType(Rows.Find(New Object() {owner, propertyName}), InformationRow)
        End Function

        Public Function AddInformationRow(ByVal id As Integer, ByVal owner As String, ByVal propertyName As String, ByVal numericValue As Double, _
                                          ByVal dateValue As Date, ByVal stringValue As String, ByVal booleanValue As Boolean) As InformationRow
            Dim row As InformationRow = CType(NewRow(), InformationRow)
            ' The values follow the column order set in the constructor: Id, Owner, PropertyName,
            ' NumericValue, DateValue, StringValue, BooleanValue. Every row therefore carries all
            ' four typed values, whichever one the caller uses.
            row.ItemArray = New Object() {id, owner, propertyName, numericValue, dateValue, stringValue, booleanValue}
            Rows.Add(row)
            Return row
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(InformationRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New InformationRow(builder)
        End Function
    End Class

    ''' <summary>
    ''' The constructor is Friend, so rows come from InformationDataTable.NewRow rather than from
    ''' callers building them directly.
    ''' </summary>
    Public Class InformationRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public Property NumericValue() As Double
            Get
                ' If the column holds DBNull, this conversion throws InvalidCastException instead
                ' of returning 0.
                Return CType(Me("NumericValue"), Double)
            End Get
            Set(ByVal value As Double)
                Me("NumericValue") = value
            End Set
        End Property

        Public Property DateValue() As Date
            Get
                Return CType(Me("DateValue"), Date)
            End Get
            Set(ByVal value As Date)
                Me("DateValue") = value
            End Set
        End Property

        Public Property StringValue() As String
            Get
                Return CType(Me("StringValue"), String)
            End Get
            Set(ByVal value As String)
                Me("StringValue") = value
            End Set
        End Property

        Public Property BooleanValue() As Boolean
            Get
                Return CType(Me("BooleanValue"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("BooleanValue") = value
            End Set
        End Property
    End Class
End Class
