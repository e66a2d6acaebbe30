' Holds two strings given to the constructor, exposing the first as FuriganaString and the second
' as ResultString; neither can change once the object exists.
Namespace IMEComp
''' <summary>
''' コントロールの変換イベントのデータを含む
''' </summary>
Public Class ConvertedEventArgs
   Inherits EventArgs

   Public Sub New(ByVal f As String, ByVal r As String)
      m_Furigana = f
      m_Result = r
   End Sub

   Public ReadOnly Property FuriganaString() As String
      Get
         Return m_Furigana
      End Get
   End Property
   Public ReadOnly Property ResultString() As String
      Get
         Return m_Result
      End Get
   End Property

   Private m_Furigana, m_Result As String


End Class
End Namespace
