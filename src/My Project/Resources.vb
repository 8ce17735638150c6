Namespace My.Resources

    ' Reads back the art that WeeTuneBeastie.vbproj embeds from the Resources folder.
    <HideModuleName()>
    Friend Module Resources
        ''' <summary>
        ''' Looks the resource up by its bare manifest name in the assembly that holds this module;
        ''' a name that is not embedded gives Nothing from GetManifestResourceStream.
        ''' </summary>
        Private Function Embedded(ByVal name As String) As Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream(name)
        End Function

        ''' <summary>
        ''' Each icon is read once, when the module is first used, and the same instance is returned
        ''' from then on.
        ''' </summary>
        Friend ReadOnly Property Stopped As New Icon(Embedded("Stopped"))
        Friend ReadOnly Property Paused As New Icon(Embedded("Paused"))
        Friend ReadOnly Property Running As New Icon(Embedded("Running"))
        Friend ReadOnly Property R_MT As New Icon(Embedded("R_MT"))
        Friend ReadOnly Property R_noFS As New Icon(Embedded("R_noFS"))

        ''' <summary>
        ''' Unlike the icons, each read opens a new stream, with its own position, which the caller
        ''' must dispose.
        ''' </summary>
        Friend ReadOnly Property TuneWav As Stream
            Get
                Return Embedded("TuneWav")
            End Get
        End Property
    End Module
End Namespace
