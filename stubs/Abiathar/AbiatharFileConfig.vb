' This project's stand-in for the Abiathar level editor (which can't be had): the settings of an
' ADEPS compound that Tharify writes and reads.

Public Class AbiatharFileConfig
    Inherits Interop.FleexConfig
    Public MapType As String
    Public MapFiles As MapFileConfig
    Public TileInfoLoader As TileinfoUsageConfig
    Public GraphicsFiles As GraphFileConfig
    Public EgaSettings As GraphSettings
    Public MapEdgeTile As Integer
    Public InfoplaneTileCount As Integer

    Public Class MapFileConfig
        Inherits Interop.FleexConfig
        Public GameMaps As String
        Public MapHead As String
    End Class

    Public Class TileinfoUsageConfig
        Inherits Interop.FleexConfig
        Public UseTileinfo As Boolean
    End Class

    Public Class GraphFileConfig
        Inherits Interop.FleexConfig
        Public UseBitmap As Boolean
        Public UnmaskedBmp As String
        Public MaskedBmp As String
        Public InfoplaneBmp As String
    End Class

    Public Class GraphSettings
        Inherits Interop.FleexConfig
        Public BackTileCount As Integer
        Public ForeTileCount As Integer
    End Class
End Class
