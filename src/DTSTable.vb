''' <summary>
''' Base of the hand-written typed tables: each row is a TRow, made by its constructor that
''' takes the DataRowBuilder.
''' </summary>
Public MustInherit Class DTSTable(Of TRow As DataRow)
    Inherits DataTable

    Protected Sub New(ByVal iTableName As String)
        MyBase.New(iTableName)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal iIndex As Integer) As TRow
        Get
            Return Rows(iIndex)
        End Get
    End Property

    Protected Overrides Function GetRowType() As Type
        Return GetType(TRow)
    End Function

    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return Activator.CreateInstance(GetType(TRow), builder)
    End Function
End Class
