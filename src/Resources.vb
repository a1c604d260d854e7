Namespace My.Resources
    ''' <summary>
    ''' プロジェクトのリソース（DorlaLin.ico は埋め込みリソース）
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property DorlaLin As System.Drawing.Icon
            Get
                Return New System.Drawing.Icon(GetType(Resources).Assembly.GetManifestResourceStream("BluetoothChecker.DorlaLin.ico"))
            End Get
        End Property
    End Module
End Namespace
