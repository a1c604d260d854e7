Namespace My.Resources
    ''' <summary>
    ''' プロジェクトのリソース（DorlaLin.ico は埋め込みリソース）
    ''' </summary>
    Friend Module Resources
        ''' <summary>
        ''' Builds a new Icon from the embedded stream on every read, so each caller gets its own
        ''' instance.
        ''' </summary>
        Friend ReadOnly Property DorlaLin As Icon
            Get
                Return New Icon(GetType(Resources).Assembly.GetManifestResourceStream("BluetoothChecker.DorlaLin.ico"))
            End Get
        End Property
    End Module
End Namespace
