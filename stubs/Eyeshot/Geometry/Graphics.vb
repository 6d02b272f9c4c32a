' Stand-in for devDept.Eyeshot, written from the program's callers (devDept.Graphics: materials and background, plain data).

Imports System.Drawing

Namespace devDept.Graphics

    Public Enum backgroundStyleType
        Solid
        LinearGradient
    End Enum

    ''' <summary>The viewport background (kept for the painter; no renderer reads more than the colours).</summary>
    Public Class BackgroundSettings

        Public Property StyleMode As backgroundStyleType = backgroundStyleType.Solid
        Public Property TopColor As Color = Color.White
        Public Property BottomColor As Color = Color.White

    End Class

    ''' <summary>A colour as blue, green, red, alpha bytes.</summary>
    Public Structure ColorBGRA
        Friend B As Byte
        Friend G As Byte
        Friend R As Byte
        Friend A As Byte
    End Structure

    ''' <summary>How a texture is filtered when drawn small (only stored).</summary>
    Public Enum textureFilteringFunctionType
        Nearest
        Linear
        Mipmap
    End Enum

    ''' <summary>How a texture is laid on a surface (only stored).</summary>
    Public Enum textureMappingType
        Plane
        Cylindrical
        Spherical
        Cubic
    End Enum

    ''' <summary>A material: colours, shininess, environment factor, images (plain data).</summary>
    Public Class Material

        Public Property Ambient As Color
        Public Property Diffuse As Color
        Public Property Specular As Color
        Public Property Shininess As Single
        Public Property Environment As Single
        Public Property Description As String = ""
        Public Property MinifyingFunction As textureFilteringFunctionType = textureFilteringFunctionType.Linear
        Public Property TextureImage As Bitmap
        Public Property EnvironmentMappingImage As Bitmap

        ''' <summary>The key the material is stored under in a materials collection.</summary>
        Friend Property Name As String = ""

        Public Sub New(diffuse As Color)
            Me.New(diffuse, diffuse, Color.FromArgb(255, 255, 255), 0.5, 0, Nothing, Nothing)
        End Sub

        Public Sub New(ambient As Color, diffuse As Color, specular As Color, shininess As Double, environment As Double,
                       textureImage As Bitmap, environmentMappingImage As Bitmap)
            Me.Ambient = ambient
            Me.Diffuse = diffuse
            Me.Specular = specular
            Me.Shininess = CSng(shininess)
            Me.Environment = CSng(environment)
            Me.TextureImage = textureImage
            Me.EnvironmentMappingImage = environmentMappingImage
        End Sub

        Public Function GetKey() As String
            Return Name
        End Function

    End Class

    ''' <summary>Texture placement of a solid (plain data).</summary>
    Public Class TextureMapping

        Public Property MappingMode As textureMappingType
        Public Property ScaleX As Double = 1
        Public Property ScaleY As Double = 1
        Public Property Min As devDept.Geometry.Point3D = New devDept.Geometry.Point3D()
        Public Property Max As devDept.Geometry.Point3D = New devDept.Geometry.Point3D()

    End Class

End Namespace
