''' <summary>
''' The item list: a table of items (rows) with named columns, looked up without regard to
''' case. A DataTable holds the cells and serves as the data source of a grid.
''' </summary>
Public Class clsItemList

    <Flags()> Public Enum ItemListFlags
        ifIndex = 1
        ifNumeric = 2
        ifPositive = 4
        ifInteger = 8
        ifMin = 16
        ifMax = 32
        ifString = 64
    End Enum

    Public Enum Status
        Fresh
        Processing
        FinishedOK
        FinishedError
    End Enum

    Public Event ItemIndexChanged()

    Private ReadOnly mTable As New DataTable("ItemList")
    Private ReadOnly mStatus As New List(Of Status)
    Private mItemIndex As Integer

    Public ReadOnly Property Table As DataTable
        Get
            Return mTable
        End Get
    End Property

    Public Sub AddCol(ByVal szName As String, ByVal lFlags As ItemListFlags, Optional ByVal szUnit As String = "", Optional ByVal dMin As Double = 0, Optional ByVal dMax As Double = 0)
        Dim col As DataColumn = mTable.Columns.Add(szName, GetType(String))
        col.Caption = szUnit
        col.ExtendedProperties("Flags") = lFlags
        col.ExtendedProperties("Min") = dMin
        col.ExtendedProperties("Max") = dMax
    End Sub

    ''' <summary>Drops all columns and rows.</summary>
    Public Sub Reset()
        Clear()
        mTable.Columns.Clear()
    End Sub

    ''' <summary>Drops all rows.</summary>
    Public Sub Clear()
        mTable.Rows.Clear()
        mStatus.Clear()
        ItemIndex = 0
    End Sub

    ''' <summary>Number of items; a larger value adds empty items.</summary>
    Public Property ItemCount As Integer
        Get
            Return mTable.Rows.Count
        End Get
        Set(ByVal value As Integer)
            Do While mTable.Rows.Count < value
                mTable.Rows.Add(mTable.NewRow())
                mStatus.Add(Status.Fresh)
            Loop
        End Set
    End Property

    Public Property Item(ByVal lRow As Integer, ByVal szCol As String) As String
        Get
            Return mTable.Rows(lRow)(szCol).ToString()
        End Get
        Set(ByVal value As String)
            mTable.Rows(lRow)(szCol) = value
        End Set
    End Property

    ''' <summary>The current item.</summary>
    Public Property ItemIndex As Integer
        Get
            Return mItemIndex
        End Get
        Set(ByVal value As Integer)
            If value = mItemIndex Then Return
            mItemIndex = value
            RaiseEvent ItemIndexChanged()
        End Set
    End Property

    Public Property ItemStatus(ByVal lRow As Integer, Optional ByVal szReserved As String = "") As Status
        Get
            Return mStatus(lRow)
        End Get
        Set(ByVal value As Status)
            mStatus(lRow) = value
        End Set
    End Property

    ''' <summary>Moves to the next item. Returns True when there is none.</summary>
    Public Function NextItem(Optional ByVal lReserved As Integer = -1) As Boolean
        If mItemIndex >= ItemCount - 1 Then Return True
        ItemIndex = mItemIndex + 1
        Return False
    End Function

End Class
