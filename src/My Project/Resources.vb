' My.Resources: the files of this folder, embedded by Tharify.vbproj under their names without
' extension. NotALink is a blank placeholder image; SpriteCKn lists, one CR LF separated line per
' sprite-plane value, a name, an EGASPRIT index and optional line tokens (shared/FORMATS.md
' section 5). Objects whose frame is not known there use Keen's frame 0, crossed out.

Namespace My.Resources
    Friend Module Resources
        Private Function Stream(Name As String) As IO.Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream(Name)
        End Function

        Private Function Text(Name As String) As String
            Using Reader As New IO.StreamReader(Stream(Name))
                Return Reader.ReadToEnd()
            End Using
        End Function

        Friend ReadOnly Property NotALink As Drawing.Bitmap
            Get
                Return New Drawing.Bitmap(Stream("NotALink"))
            End Get
        End Property

        Friend ReadOnly Property SpriteCK1 As String
            Get
                Return Text("SpriteCK1")
            End Get
        End Property

        Friend ReadOnly Property SpriteCK2 As String
            Get
                Return Text("SpriteCK2")
            End Get
        End Property

        Friend ReadOnly Property SpriteCK3 As String
            Get
                Return Text("SpriteCK3")
            End Get
        End Property
    End Module
End Namespace
