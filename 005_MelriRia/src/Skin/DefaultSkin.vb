Namespace Skin

    ''' <summary>The skin the forms of MelriRia take their toolbar images from (FrmTblFastReports.LoadSkin).</summary>
    Public Class DefaultSkin

        Public Enum SkinName
            DefaultSkin = 0
            ChortkehSkin = 1
            GraySkin = 2
        End Enum

        Private Shared ActiveSkinName_ As SkinName = SkinName.DefaultSkin
        Public Shared Property ActiveSkinName() As SkinName
            Get
                Return ActiveSkinName_
            End Get
            Set(ByVal value As SkinName)
                ActiveSkinName_ = value
            End Set
        End Property

    End Class

End Namespace
