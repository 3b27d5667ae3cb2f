''' <summary>
''' Typed DataSet of the loaded stylesheets (STYLESHEET, with the ticks of their loading) and
''' of their CSS class names per tag (CSSCLASSNAME).
''' </summary>
Public Class DTSStyleSheets
    Inherits DataSet

    ''' <summary>
    ''' The constructor adds both tables to Tables. A CSSCLASSNAME row refers to its STYLESHEET row
    ''' only by the sheet name in its STYLESHEET column, because no relation or key is declared.
    ''' </summary>
    Public ReadOnly STYLESHEET As New STYLESHEETDataTable
    Public ReadOnly CSSCLASSNAME As New CSSCLASSNAMEDataTable

    Public Sub New()
        Tables.Add(STYLESHEET)
        Tables.Add(CSSCLASSNAME)
    End Sub

    Public Class STYLESHEETDataTable
        Inherits DTSTable(Of STYLESHEETRow)

        Public Sub New()
            MyBase.New("STYLESHEET")
            Columns.Add("STYLESHEET")
            ' TICKS is the only typed column (Long); STYLESHEET gets the default String type.
            Columns.Add("TICKS", GetType(Long))
        End Sub

        ''' <summary>
        ''' The values follow the column order, and DTSTable's row factory returns the row as a
        ''' STYLESHEETRow in state Added.
        ''' </summary>
        Public Function AddSTYLESHEETRow(ByVal STYLESHEET As String, ByVal TICKS As Long) As STYLESHEETRow
            Return Rows.Add(STYLESHEET, TICKS)
        End Function
    End Class

    Public Class STYLESHEETRow
        Inherits DataRow
        Public Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class

    Public Class CSSCLASSNAMEDataTable
        Inherits DTSTable(Of CSSCLASSNAMERow)

        Public Sub New()
            MyBase.New("CSSCLASSNAME")
            ' All three columns are Strings. No key is set, so the same stylesheet, tag and class
            ' can be added twice.
            For Each lsColumn As String In {"STYLESHEET", "TAGNAME", "CSSCLASSNAME"}
                Columns.Add(lsColumn)
            Next
        End Sub

        Public Function AddCSSCLASSNAMERow(ByVal STYLESHEET As String, ByVal TAGNAME As String, ByVal CSSCLASSNAME As String) As CSSCLASSNAMERow
            Return Rows.Add(STYLESHEET, TAGNAME, CSSCLASSNAME)
        End Function
    End Class

    Public Class CSSCLASSNAMERow
        Inherits DataRow
        ''' <summary>
        ''' This constructor must stay public, because DTSTable.NewRowFromBuilder creates rows
        ''' through Activator.
        ''' </summary>
        Public Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class
End Class
