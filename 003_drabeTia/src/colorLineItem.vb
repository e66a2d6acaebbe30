''' <summary>
''' Holds four colours for a line: normal and selected foreground and background. The constructor
''' sets all four, and registColorData appends an item to a list. When that list is Nothing,
''' registColorData first creates it.
''' </summary>
Public Class colorLineItem

    Private vForeColor As Color = Color.FromKnownColor(KnownColor.ControlText)
    Private vBackColor As Color = Color.FromKnownColor(KnownColor.Control)
    Private vSelectedForeColor As Color = Color.FromKnownColor(KnownColor.ControlText)
    Private vSelectedBackColor As Color = Color.FromKnownColor(KnownColor.Control)

    Public Property ForeColor() As Color
        Get
            Return vForeColor
        End Get
        Set(ByVal value As Color)
            vForeColor = value
        End Set
    End Property

    Public Property BackColor() As Color
        Get
            Return vBackColor
        End Get
        Set(ByVal value As Color)
            vBackColor = value
        End Set
    End Property

    Public Property SelectedForeColor() As Color
        Get
            Return vSelectedForeColor
        End Get
        Set(ByVal value As Color)
            vSelectedForeColor = value
        End Set
    End Property

    Public Property SelectedBackColor() As Color
        Get
            Return vSelectedBackColor
        End Get
        Set(ByVal value As Color)
            vSelectedBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' All four colours come from the arguments, so the field initializers above are replaced on
    ''' construction.
    ''' </summary>
    Public Sub New(ByVal pForeColor As Color, ByVal pBackColor As Color, ByVal pSelectedForeColor As Color, ByVal pSelectedBackColor As Color)
        vForeColor = pForeColor
        vBackColor = pBackColor
        vSelectedForeColor = pSelectedForeColor
        vSelectedBackColor = pSelectedBackColor
    End Sub

    ''' <summary>
    ''' The caller must keep the returned list, since it is a new object when pItems was Nothing.
    ''' Duplicates and Nothing items are appended without checks.
    ''' </summary>
    Public Shared Function registColorData(ByVal pItems As Generic.List(Of colorLineItem), ByVal pItem As colorLineItem) As Generic.List(Of colorLineItem)
        Try
            ' Example: passing Nothing and one item returns a new list of count 1.
            If pItems Is Nothing Then pItems = New Generic.List(Of colorLineItem)
            pItems.Add(pItem)
            Return pItems
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
