''' <summary>
''' Pairs a column name with its matching dbColumn and a NotExists flag. The constructor sets only
''' the name, so DatabaseColumn stays Nothing and NotExists stays False until other code assigns
''' them.
''' </summary>
Friend Class RtdColumn
    Private _Name As String
    Friend Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = Value
        End Set
    End Property

    Friend Sub New(ByVal Name As String)
        Me.Name = Name
    End Sub

    Private _DatabaseColumn As dbColumn
    Friend Property DatabaseColumn() As dbColumn
        Get
            Return _DatabaseColumn
        End Get
        Set(value As dbColumn)
            _DatabaseColumn = Value
        End Set
    End Property

    Private _NotExists As Boolean
    Friend Property NotExists() As Boolean
        Get
            Return _NotExists
        End Get
        Set(value As Boolean)
            _NotExists = Value
        End Set
    End Property
End Class
