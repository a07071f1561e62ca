' Carries the numbers and images for one processed model as plain settable properties, with no
' logic of its own: a triangle count, three sizes, a volume, four weight estimates, a stats text
' and six images.
Imports System.Windows.Media.Imaging

Public Class StlProcessResult
    ''' <summary>
    ''' Numeric properties start at 0 and strings empty, so unset values read as 0 or "" rather than
    ''' Nothing.
    ''' </summary>
    Public Property TriangleCount As Integer = 0
    Public Property SizeX As Decimal = 0
    Public Property SizeY As Decimal = 0
    Public Property SizeZ As Decimal = 0
    Public Property VolumeMm3 As Decimal = 0
    Public Property EstWeight18k As Decimal = 0
    Public Property EstWeight22k As Decimal = 0
    Public Property EstWeightSilver As Decimal = 0
    Public Property EstWeightPlatinum As Decimal = 0
    Public Property StatsText As String = ""
    ''' <summary>
    ''' Each image has a BitmapImage and a Base64 string set independently, and nothing here keeps
    ''' the pair in step.
    ''' </summary>
    Public Property RenderImageSource As BitmapImage
    Public Property RenderImageBase64 As String = ""
    Public Property ThumbnailSource As BitmapImage
    Public Property ThumbnailBase64 As String = ""
    Public Property ThumbnailAngle1Source As BitmapImage
    Public Property ThumbnailAngle1Base64 As String = ""
    Public Property ThumbnailAngle2Source As BitmapImage
    Public Property ThumbnailAngle2Base64 As String = ""
    Public Property ThumbnailAngle3Source As BitmapImage
    Public Property ThumbnailAngle3Base64 As String = ""
    Public Property ThumbnailAngle4Source As BitmapImage
    Public Property ThumbnailAngle4Base64 As String = ""
    Public Property BlueprintImageSource As BitmapImage
    Public Property BlueprintBase64 As String = ""
End Class
