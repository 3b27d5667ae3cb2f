''' <summary>
''' Typed DataSet of the mime directories: each MIMEDIRECTORY row ties a server folder to a
''' local mount and a web prefix.
''' </summary>
Public Class DTSMimeDirectories
    Inherits DataSet

    ''' <summary>
    ''' Created with the DataSet and registered in Tables by the constructor, so anything that reads
    ''' or writes the whole DataSet sees this table.
    ''' </summary>
    Public ReadOnly MIMEDIRECTORY As New MIMEDIRECTORYDataTable

    Public Sub New()
        Tables.Add(MIMEDIRECTORY)
    End Sub

    ''' <summary>
    ''' SYNCED is the only typed column (Boolean). The other six are added without a type and are
    ''' therefore String columns, in the order that AddMIMEDIRECTORYRow and ItemArray both rely on.
    ''' </summary>
    Public Class MIMEDIRECTORYDataTable
        Inherits DTSTable(Of MIMEDIRECTORYRow)

        Public Sub New()
            MyBase.New("MIMEDIRECTORY")
            Columns.Add("SYNCED", GetType(Boolean))
            For Each lsColumn As String In {"MIMEDIR", "MIMEMOUNT", "WEBPREFIX", "TMSTMP", "LANG", "SYSID"}
                Columns.Add(lsColumn)
            Next
        End Sub

        Public Function AddMIMEDIRECTORYRow(ByVal SYNCED As Boolean, ByVal MIMEDIR As String, ByVal MIMEMOUNT As String, ByVal WEBPREFIX As String, ByVal TMSTMP As String, ByVal LANG As String, ByVal SYSID As String) As MIMEDIRECTORYRow
            ' The values must follow the column order. The row is created through
            ' DTSTable.NewRowFromBuilder, so the DataRow returned is a MIMEDIRECTORYRow. It comes
            ' back in state Added until AcceptChanges.
            Return Rows.Add(SYNCED, MIMEDIR, MIMEMOUNT, WEBPREFIX, TMSTMP, LANG, SYSID)
        End Function
    End Class

    ''' <summary>
    ''' DTSTable creates this row type with Activator.CreateInstance, which needs this public
    ''' constructor taking the DataRowBuilder.
    ''' </summary>
    Public Class MIMEDIRECTORYRow
        Inherits DataRow

        Public Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' Call this before SYNCED on rows that may hold DBNull: the SYNCED getter converts the
        ''' stored object to Boolean, and DBNull cannot be converted.
        ''' </summary>
        Public Function IsSYNCEDNull() As Boolean
            Return IsNull("SYNCED")
        End Function

        Public Property SYNCED() As Boolean
            Get
                Return Me("SYNCED")
            End Get
            Set(ByVal value As Boolean)
                Me("SYNCED") = value
            End Set
        End Property

        Public Property MIMEDIR() As String
            Get
                Return Me("MIMEDIR")
            End Get
            Set(ByVal value As String)
                Me("MIMEDIR") = value
            End Set
        End Property

        Public Property MIMEMOUNT() As String
            Get
                Return Me("MIMEMOUNT")
            End Get
            Set(ByVal value As String)
                Me("MIMEMOUNT") = value
            End Set
        End Property

        Public Property WEBPREFIX() As String
            Get
                Return Me("WEBPREFIX")
            End Get
            Set(ByVal value As String)
                Me("WEBPREFIX") = value
            End Set
        End Property

        ''' <summary>
        ''' Like the other String getters, this converts the stored object implicitly, so a DBNull
        ''' value throws an InvalidCastException instead of giving an empty string.
        ''' </summary>
        Public Property TMSTMP() As String
            Get
                Return Me("TMSTMP")
            End Get
            Set(ByVal value As String)
                Me("TMSTMP") = value
            End Set
        End Property

        Public Property LANG() As String
            Get
                Return Me("LANG")
            End Get
            Set(ByVal value As String)
                Me("LANG") = value
            End Set
        End Property

        Public Property SYSID() As String
            Get
                Return Me("SYSID")
            End Get
            Set(ByVal value As String)
                Me("SYSID") = value
            End Set
        End Property
    End Class
End Class
