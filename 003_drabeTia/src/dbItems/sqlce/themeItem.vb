' Builds a theme record for the SQL CE data layer by copying each constructor argument straight
' into the fields inherited from the shared themeItem base.
Namespace dbItems.sqlce
Public Class themeItem
    Inherits drabeTia.dbItems.themeItem

    Sub New(ByVal pAppCode As Integer, ByVal pName As String, ByVal pBack As Integer, ByVal pForeLabel As Integer, ByVal pForeButton As Integer, ByVal pBorderButton As Integer, ByVal pGridSize As Integer, ByVal pIsShowGrid As Boolean)
        vAppCode = pAppCode
        vName = pName
        vBack = pBack
        vForeLabel = pForeLabel
        vForeButton = pForeButton
        vBorderButton = pBorderButton
        vGridSize = pGridSize
        ' Values are stored as given, with no range checks.
        vIsShowGrid = pIsShowGrid
    End Sub

End Class
End Namespace
