''' <summary>
''' The punches read from a clock before they are saved: table FICHADAS with typed rows.
''' </summary>
Public Class DataSetIMPORTAR_FICHADAS
    Inherits DataSet

    ''' <summary>
    ''' The table is built with the dataset, and the constructor adds it to Tables.
    ''' Tables("FICHADAS") and this field are therefore the same object.
    ''' </summary>
    Public ReadOnly FICHADAS As New FICHADASDataTable

    Public Sub New()
        Tables.Add(FICHADAS)
    End Sub

    Public Class FICHADASDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("FICHADAS")
            Columns.Add("LEGAJO", GetType(String))
            Columns.Add("FECHA_HORA", GetType(DateTime))
            Columns.Add("TIPO_FICHADA", GetType(Byte))
            Columns.Add("EXISTE", GetType(Boolean))
        End Sub

        ''' <summary>
        ''' A plain cast of Rows(index). It works only because NewRowFromBuilder makes every row of
        ''' this table a FICHADASRow.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As FICHADASRow
            Get
                Return CType(Rows(index), FICHADASRow)
            End Get
        End Property

        Public Function NewFICHADASRow() As FICHADASRow
            Return CType(NewRow(), FICHADASRow)
        End Function

        ''' <summary>
        ''' The row must come from NewFICHADASRow on this same table; DataTable refuses a row that
        ''' was made by another table.
        ''' </summary>
        Public Sub AddFICHADASRow(row As FICHADASRow)
            Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Without this override NewRow would build a plain DataRow, and the casts in Item and
        ''' NewFICHADASRow would throw InvalidCastException.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            Return New FICHADASRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            Return GetType(FICHADASRow)
        End Function
    End Class

    Public Class FICHADASRow
        Inherits DataRow

        Friend Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' The columns allow nulls, so a getter used on an unset field meets DBNull and CStr, CDate
        ''' or CBool throws. IsLEGAJONull is the only check offered, and it covers LEGAJO alone.
        ''' </summary>
        Public Property LEGAJO As String
            Get
                Return CStr(Me("LEGAJO"))
            End Get
            Set(value As String)
                Me("LEGAJO") = value
            End Set
        End Property

        Public Property FECHA_HORA As DateTime
            Get
                Return CDate(Me("FECHA_HORA"))
            End Get
            Set(value As DateTime)
                Me("FECHA_HORA") = value
            End Set
        End Property

        Public Property TIPO_FICHADA As TiposFichadaENUM
            Get
                Return CType(Me("TIPO_FICHADA"), TiposFichadaENUM)
            End Get
            Set(value As TiposFichadaENUM)
                Me("TIPO_FICHADA") = value
            End Set
        End Property

        Public Property EXISTE As Boolean
            Get
                Return CBool(Me("EXISTE"))
            End Get
            Set(value As Boolean)
                Me("EXISTE") = value
            End Set
        End Property

        Public Function IsLEGAJONull() As Boolean
            Return IsNull("LEGAJO")
        End Function
    End Class

End Class
