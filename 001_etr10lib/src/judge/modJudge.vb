Namespace judge

    Public Module modJudge

        ''' <summary>コンテンツ区分（ｅトレ / ｅジャッジ）</summary>
        Public Enum CONTENT_DIV
            ''' <summary>
            ''' ETR and EJ are fixed explicitly at 0 and 1.
            ''' </summary>
            ETR = 0
            EJ = 1
        End Enum

    End Module

End Namespace
