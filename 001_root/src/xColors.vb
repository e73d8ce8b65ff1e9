' Holds application-wide palettes of opaque colours, grouped into triples named C1, C2 and C3 per
' variant, plus one boxed position value. All members are Friend Shared properties, so any code in
' the assembly reads or replaces the same values without an instance. In every triple shown no
' channel decreases from C1 to C3, giving a dark-to-lighter progression.
Imports System.Drawing

Public Class xColors

#Region "Blend Colors"

    ''' <summary>
    ''' FromArgb with three arguments sets alpha to 255, so each colour here is fully opaque.
    ''' </summary>
    Friend Shared Property BlendC1 As Color = Color.FromArgb(15, 15, 18)
    Friend Shared Property BlendC2 As Color = Color.FromArgb(15, 18, 20)
    Friend Shared Property BlendC3 As Color = Color.FromArgb(25, 25, 30)

    ''' <summary>
    ''' The Female triples swap red and blue of the base triples, e.g. (15,15,18) becomes
    ''' (18,15,15).
    ''' </summary>
    Friend Shared Property BlendC1_Female As Color = Color.FromArgb(18, 15, 15)
    Friend Shared Property BlendC2_Female As Color = Color.FromArgb(20, 18, 15)
    Friend Shared Property BlendC3_Female As Color = Color.FromArgb(30, 25, 25)

    Friend Shared Property BlendC1F As Color = Color.FromArgb(30, 40, 45)
    Friend Shared Property BlendC2F As Color = Color.FromArgb(30, 50, 70)
    Friend Shared Property BlendC3F As Color = Color.FromArgb(50, 70, 85)

    ''' <summary>
    ''' Same swap applied to the F triples: (30,40,45) becomes (45,40,30).
    ''' </summary>
    Friend Shared Property BlendC1F_Female As Color = Color.FromArgb(45, 40, 30)
    Friend Shared Property BlendC2F_Female As Color = Color.FromArgb(70, 50, 30)
    Friend Shared Property BlendC3F_Female As Color = Color.FromArgb(85, 70, 50)

    Friend Shared Property BlendC1Negative As Color = Color.FromArgb(40, 15, 15)
    Friend Shared Property BlendC2Negative As Color = Color.FromArgb(50, 18, 15)
    Friend Shared Property BlendC3Negative As Color = Color.FromArgb(60, 25, 25)

    Friend Shared Property BlendC1FNegative As Color = Color.FromArgb(55, 10, 10)
    Friend Shared Property BlendC2FNegative As Color = Color.FromArgb(70, 20, 10)
    Friend Shared Property BlendC3FNegative As Color = Color.FromArgb(85, 20, 10)

    Friend Shared Property BlendC1Main As Color = Color.FromArgb(25, 25, 40)
    Friend Shared Property BlendC2Main As Color = Color.FromArgb(30, 30, 60)
    Friend Shared Property BlendC3Main As Color = Color.FromArgb(40, 40, 90)

    Friend Shared Property BlendC1New As Color = Color.FromArgb(50, 60, 60)
    Friend Shared Property BlendC2New As Color = Color.FromArgb(50, 80, 80)
    Friend Shared Property BlendC3New As Color = Color.FromArgb(60, 90, 90)

    Friend Shared Property BlendC1Lime As Color = Color.FromArgb(15, 30, 30)
    Friend Shared Property BlendC2Lime As Color = Color.FromArgb(15, 40, 40)
    Friend Shared Property BlendC3Lime As Color = Color.FromArgb(25, 55, 55)

    Friend Shared Property BlendC1FLime As Color = Color.FromArgb(30, 60, 60)
    Friend Shared Property BlendC2FLime As Color = Color.FromArgb(30, 90, 90)
    Friend Shared Property BlendC3FLime As Color = Color.FromArgb(50, 105, 105)

    ''' <summary>
    ''' Identical values to BlendC1 through BlendC3 but separate properties, so changing one set
    ''' leaves the other untouched.
    ''' </summary>
    Friend Shared Property BlendC1DarkBlue As Color = Color.FromArgb(15, 15, 18)
    Friend Shared Property BlendC2DarkBlue As Color = Color.FromArgb(15, 18, 20)
    Friend Shared Property BlendC3DarkBlue As Color = Color.FromArgb(25, 25, 30)

    Friend Shared Property BlendC1FDarkBlue As Color = Color.FromArgb(20, 25, 30)
    Friend Shared Property BlendC2FDarkBlue As Color = Color.FromArgb(20, 30, 40)
    Friend Shared Property BlendC3FDarkBlue As Color = Color.FromArgb(30, 40, 55)

    ''' <summary>
    ''' Typed Object, so 0.8 is held as a boxed Double and callers must convert it, e.g. with CSng,
    ''' before numeric use.
    ''' </summary>
    Friend Shared Property BlendMidlePos As Object = 0.8

#End Region

End Class
