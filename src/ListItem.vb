''' <summary>
''' Orders ListItem objects by their sort name, mRealName, without regard to case, through IComparer
''' so that sort routines taking a comparer can use it. Each ListItem carries an ID, a display name,
''' a file and a sort name that falls back to the display name. ToString returns the display name,
''' so lists show that while the comparer orders by sort name.
''' </summary>
Public Class SortListArray
    Implements IComparer

    ''' <summary>
    ''' True by default, so the parameterless constructor gives ascending order.
    ''' </summary>
    Private _Ascending As Boolean = True

    Public Sub New()
    End Sub

    Public Sub New(ByVal Ascending As Boolean)
        _Ascending = Ascending
    End Sub

    ''' <summary>
    ''' Both arguments must be ListItem: other types make CType throw InvalidCastException, and
    ''' Nothing fails when mRealName is read.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
                     Implements IComparer.Compare

        If _Ascending Then
            Return New CaseInsensitiveComparer().Compare(CType(x, ListItem).mRealName, CType(y, ListItem).mRealName)
        Else
            ' Descending order compares the sort name with y and x swapped,
            ' so it is the reverse of ascending order.
            Return New CaseInsensitiveComparer().Compare(CType(y, ListItem).mRealName, CType(x, ListItem).mRealName)
        End If
    End Function

End Class

Public Class ListItem
    Private mID As Integer
    Private mName As String
    Private mFile As String
    ''' <summary>
    ''' Public so SortListArray can read it directly.
    ''' </summary>
    Public mRealName As String
    Public Sub New(ByVal ID As Integer, ByVal Name As String, Optional ByVal tFile As String = "", Optional ByVal RealName As String = "")
        mID = ID
        mName = Name
        mRealName = RealName
        ' New ListItem(3, "Tank") leaves RealName empty, so mRealName becomes "Tank" and sorting
        ' uses the display name.
        If RealName = "" Then
            mRealName = mName
        End If
        mFile = tFile
    End Sub
    Public Sub New()
    End Sub
    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property
    Public Property File() As String
        Get
            Return mFile
        End Get
        Set(ByVal Value As String)
            mFile = Value
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return mName
    End Function
End Class
