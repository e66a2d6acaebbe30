''' <summary>
''' Holds the shared objects an application is built with, so that library code which needs
''' the settings, the system information or the message resources can reach them in one place.
''' </summary>
Public Class core

    Public Property SystemInfo As systemInfoItem

    Public Property MsgItem As appException

    Public Property UtilItem As util

    Public Property LogItem As logCtrl

    Public Sub New(ByVal pSystemInfo As systemInfoItem, ByVal pMsgItem As appException, ByVal pUtil As util, ByVal pLog As logCtrl, ByVal pDbItem As dbItems.dbItem)
        SystemInfo = pSystemInfo
        MsgItem = pMsgItem
        UtilItem = pUtil
        LogItem = pLog
    End Sub

End Class
