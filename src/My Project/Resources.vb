Namespace My.Resources

    ' Reads back the art that WeeTuneBeastie.vbproj embeds from the Resources folder.
    <HideModuleName()>
    Friend Module Resources
        Private Function Embedded(ByVal name As String) As Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream(name)
        End Function

        Friend ReadOnly Property Stopped As Icon
            Get
                Return New Icon(Embedded("Stopped"))
            End Get
        End Property

        Friend ReadOnly Property Paused As Icon
            Get
                Return New Icon(Embedded("Paused"))
            End Get
        End Property

        Friend ReadOnly Property Running As Icon
            Get
                Return New Icon(Embedded("Running"))
            End Get
        End Property

        Friend ReadOnly Property R_MT As Icon
            Get
                Return New Icon(Embedded("R_MT"))
            End Get
        End Property

        Friend ReadOnly Property R_noFS As Icon
            Get
                Return New Icon(Embedded("R_noFS"))
            End Get
        End Property

        Friend ReadOnly Property TuneWav As Stream
            Get
                Return Embedded("TuneWav")
            End Get
        End Property
    End Module
End Namespace
