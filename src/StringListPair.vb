''' <summary>
''' Serializable holder for three strings: an ID, a Value and an Explanation. The constructor sets
''' Explanation to String.Empty, while ID and Value stay Nothing until set. Each property stores and
''' returns its value unchanged.
''' </summary>
<Serializable()> _
Public Class StringListPair
    Private myID As String
    Private myValue As String
    Private myExp As String
    Sub New()
        myExp = String.Empty
    End Sub
    Public Property ID() As String
        Get
            Return myID
        End Get
        Set(ByVal value As String)
            myID = value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return myValue
        End Get
        Set(ByVal value As String)
            myValue = value
        End Set
    End Property
    Public Property Explanation() As String
        Get
            Return myExp
        End Get
        Set(ByVal value As String)
            myExp = value
        End Set
    End Property
End Class
