''' <summary>
''' Exception carrying a message code. The text for the code is read from the resource manager
''' of the caller's message item (built with New(systemInfoItem, ResourceManager)); "{0}" in the
''' text is replaced by the inner exception's message, or by pParams when they are given.
''' </summary>
Public Class appException
    Inherits ApplicationException

    Private vSystemInfo As systemInfoItem = Nothing
    Private vRm As System.Resources.ResourceManager = Nothing

    Public Property Code As String = String.Empty
    Public Property Icon As MessageBoxIcon = MessageBoxIcon.None
    Public Property Buttons As MessageBoxButtons = MessageBoxButtons.OK
    Public Property MsgInfo As appException = Nothing
    Public Property AddMessage As String = String.Empty
    Public Property Params As Object() = Nothing
    Public Property Title As String = String.Empty

    ''' <summary>
    ''' The message item of an application: it knows where the texts and the title come from.
    ''' </summary>
    Public Sub New(ByVal pSystemInfo As systemInfoItem, ByVal pRm As System.Resources.ResourceManager)
        vSystemInfo = pSystemInfo
        vRm = pRm
    End Sub

    Public Sub New(ByVal pCode As String, ByVal pIcon As MessageBoxIcon, ByVal pButtons As MessageBoxButtons, _
                   ByVal pMsgInfo As appException, ByVal pInnerException As Exception, ByVal pAddMessage As String, _
                   ByVal pParams As Object(), ByVal pOwner As IWin32Window, ByVal pTitle As String)
        MyBase.New(pCode, pInnerException)
        Code = pCode
        Icon = pIcon
        Buttons = pButtons
        MsgInfo = pMsgInfo
        AddMessage = pAddMessage
        Params = pParams
        Title = pTitle
    End Sub

    ''' <summary>
    ''' The resource text for Code, formatted, with AddMessage on a new line when given.
    ''' </summary>
    Public Overrides ReadOnly Property Message As String
        Get
            If MsgInfo Is Nothing OrElse MsgInfo.vRm Is Nothing Then Return Code
            Dim vText As String = MsgInfo.vRm.GetString(Code)
            If vText Is Nothing Then Return Code
            If Params IsNot Nothing Then
                vText = String.Format(vText, Params)
            ElseIf InnerException IsNot Nothing Then
                vText = String.Format(vText, InnerException.Message)
            End If
            If Not String.IsNullOrEmpty(AddMessage) Then vText &= vbCrLf & AddMessage
            Return vText
        End Get
    End Property

    ''' <summary>
    ''' Shows this message in a message box titled with the application title.
    ''' </summary>
    Public Function showMessage(ByVal pOwner As IWin32Window) As DialogResult
        Dim vTitle As String = Title
        If String.IsNullOrEmpty(vTitle) AndAlso MsgInfo IsNot Nothing AndAlso MsgInfo.vSystemInfo IsNot Nothing Then
            vTitle = MsgInfo.vSystemInfo.getAplTitle()
        End If
        Return MessageBox.Show(pOwner, Message, vTitle, Buttons, Icon)
    End Function

    ''' <summary>
    ''' Shows the message for pCode without throwing it.
    ''' </summary>
    Public Function showMessage(ByVal pCode As String, ByVal pIcon As MessageBoxIcon, ByVal pButtons As MessageBoxButtons, _
                                ByVal pMsgInfo As appException, ByVal pInnerException As Exception, ByVal pAddMessage As String, _
                                ByVal pParams As Object(), ByVal pOwner As IWin32Window, ByVal pTitle As String) As DialogResult
        Return New appException(pCode, pIcon, pButtons, pMsgInfo, pInnerException, pAddMessage, pParams, pOwner, pTitle).showMessage(pOwner)
    End Function

End Class
