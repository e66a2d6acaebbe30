Namespace dbItems
''' <summary>
''' Theme settings. Colour fields are ARGB integers, and setTheme applies only Back and GridSize.
''' </summary>
Public Class themeItem
    ''' <summary>
    ''' Zero means no theme is chosen, so setTheme leaves every control untouched until this is set
    ''' to a non-zero code.
    ''' </summary>
    Protected vAppCode As Integer = 0
    Protected vName As String = String.Empty
    Protected vBack As Integer = 0
    Protected vForeLabel As Integer = 0
    Protected vForeButton As Integer = 0
    Protected vBorderButton As Integer = 0
    Protected vGridSize As Integer = 0
    ''' <summary>
    ''' Defaults to True, and setTheme never reads it.
    ''' </summary>
    Protected vIsShowGrid As Boolean = True

    Public Property AppCode() As Integer
        Get
            Return vAppCode
        End Get
        Set(ByVal value As Integer)
            vAppCode = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return vName
        End Get
        Set(ByVal value As String)
            vName = value
        End Set
    End Property
    Public Property Back() As Integer
        Get
            Return vBack
        End Get
        Set(ByVal value As Integer)
            vBack = value
        End Set
    End Property
    Public Property ForeLabel() As Integer
        Get
            Return vForeLabel
        End Get
        Set(ByVal value As Integer)
            vForeLabel = value
        End Set
    End Property
    Public Property ForeButton() As Integer
        Get
            Return vForeButton
        End Get
        Set(ByVal value As Integer)
            vForeButton = value
        End Set
    End Property
    Public Property BorderButton() As Integer
        Get
            Return vBorderButton
        End Get
        Set(ByVal value As Integer)
            vBorderButton = value
        End Set
    End Property
    Public Property GridSize() As Integer
        Get
            Return vGridSize
        End Get
        Set(ByVal value As Integer)
            vGridSize = value
        End Set
    End Property
    Public Property IsShowGrid() As Boolean
        Get
            Return vIsShowGrid
        End Get
        Set(ByVal value As Boolean)
            vIsShowGrid = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps every field default, so AppCode stays 0 and setTheme does nothing on an instance built
    ''' this way.
    ''' </summary>
    Sub New()

    End Sub
    Sub New(ByVal pAppCode As Integer, ByVal pName As String, ByVal pBack As Integer, ByVal pForeLabel As Integer, ByVal pForeButton As Integer, ByVal pBorderButton As Integer, ByVal pGridSize As Integer, ByVal pIsShowGrid As Boolean)
        vAppCode = pAppCode
        vName = pName
        vBack = pBack
        vForeLabel = pForeLabel
        vForeButton = pForeButton
        vBorderButton = pBorderButton
        vGridSize = pGridSize
        vIsShowGrid = pIsShowGrid
    End Sub

    Public Overridable Sub getAppData()

    End Sub

    '========= 外部ファイルが指定されている場合は絶対パスに変換する
    Public Shared Function getRelatedPath(ByVal pFileName As String, ByVal pBasePath As String) As String
        Try
            ' Nothing also compares equal to String.Empty in Visual Basic, so a missing name
            ' returns an empty string before IndexOf is reached.
            If pFileName = String.Empty Then
                Return String.Empty
            ElseIf pFileName.IndexOf(":") < 0 Then
                Return pBasePath & "\" & pFileName
            Else
                ' A name with a colon, such as "D:\img\a.bmp", is returned unchanged.
                Return pFileName
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '========= テーマ情報の設定
    Public Sub setTheme(ByVal ctrl As Control)
        Try
            If vAppCode = 0 Then
                Exit Sub
            End If
            ' Only forms, status strips, tab pages and tab controls get the background colour, and
            ' other controls keep their own.
            If TypeOf (ctrl) Is Form OrElse (TypeOf (ctrl) Is System.Windows.Forms.StatusStrip) _
             OrElse (TypeOf (ctrl) Is System.Windows.Forms.TabPage _
             OrElse TypeOf (ctrl) Is System.Windows.Forms.TabControl) Then
                ' FromArgb reads alpha from the high byte, so a Back value with no alpha bits is
                ' fully transparent.
                ctrl.BackColor = System.Drawing.Color.FromArgb(Back)
            End If

            ' Only direct children are visited here. List boxes and list views get the font and
            ' are not descended into, other controls with children are handled recursively, and
            ' the rest are left alone.
            For Each cntl As Control In ctrl.Controls
                If TypeOf (cntl) Is System.Windows.Forms.ListBox OrElse TypeOf (cntl) Is System.Windows.Forms.ListView Then
                    ' The family comes from the parent control. GridSize 0 or less makes the Font
                    ' constructor throw, which is reported as a theme failure.
                    cntl.Font = New Drawing.Font(ctrl.Font.FontFamily, GridSize, Drawing.FontStyle.Regular)
                ElseIf cntl.HasChildren Then
                    ' The child becomes the parent in the call, so its own font family is used for
                    ' any lists inside it, and its background is set if it is one of the listed
                    ' types.
                    setTheme(cntl)
                End If
            Next
        Catch ex As Exception
            ' Only the message is kept. Each level of recursion adds the prefix again, so a
            ' failure two levels down carries it three times.
            Throw New Exception("テーマ情報の設定に失敗しました。" & ex.Message)
        End Try
    End Sub

End Class
End Namespace
