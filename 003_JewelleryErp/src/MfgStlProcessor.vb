' Turns STL bytes into jewellery statistics and images. ParseStlGeometry reads binary or ASCII
' triangles, along with their bounds and a signed volume. GetOrPrepareGeometry then reorients the
' mesh, finds raised prong tips on a top-down height map, validates stone seats, sinks the tips
' and scales everything into a 100-unit box, caching the result under a lock. That prepared
' geometry feeds two consumers: BuildRealisticModelGroup, which assembles WPF Model3D meshes with
' matcap-textured gold and faceted diamonds, and RenderRealisticProductImage, a software z-buffer
' rasterizer that shades at twice the output size and downsamples. ProcessStlBytes pairs the
' statistics with a fixed-angle render, and the try-on helpers load a wearing photo and composite
' a render onto it.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Media3D

''' <summary>
''' Every member is Shared, so callers use the class directly; the only state lives in the static
''' caches below, which persist for the life of the process.
''' </summary>
Public Class MfgStlProcessor
    ''' <summary>
    ''' Reads an STL file and processes its geometry into dimensions, volume, estimated metal weights
    ''' and a realistic studio render.
    ''' </summary>
    Public Shared Function ProcessStlFile(filePath As String, designCode As String, qrId As String, itemName As String, Optional stoneCountHint As Integer = 25) As StlProcessResult
        ' Loads the whole file into memory in one read and passes on only the bare file name, not
        ' the path; any IO exception from the read reaches the caller unchanged.
        Dim bytes = File.ReadAllBytes(filePath)
        Return ProcessStlBytes(bytes, Path.GetFileName(filePath), designCode, qrId, itemName, stoneCountHint)
    End Function

    ''' <summary>
    ''' Fills the ByRef outputs from raw STL bytes. positions holds three consecutive points per
    ''' triangle with no vertex sharing, and the six bounds widen for every accepted vertex.
    ''' triCount counts triangles. totalSignedVolume sums the signed volume of each triangle's
    ''' tetrahedron with the origin, which for a closed, consistently wound mesh equals the enclosed
    ''' volume wherever the origin lies.
    ''' </summary>
    Public Shared Sub ParseStlGeometry(bytes As Byte(), ByRef positions As List(Of Point3D),
                                        ByRef minX As Double, ByRef maxX As Double,
                                        ByRef minY As Double, ByRef maxY As Double,
                                        ByRef minZ As Double, ByRef maxZ As Double,
                                        ByRef triCount As Integer, ByRef totalSignedVolume As Double)
        ' All outputs are reset first. On short or empty input the list is empty, the counts are
        ' zero and the bounds stay at MaxValue/MinValue, so callers detect failure by the empty
        ' list rather than by the bounds.
        positions = New List(Of Point3D)()
        minX = Double.MaxValue : maxX = Double.MinValue
        minY = Double.MaxValue : maxY = Double.MinValue
        minZ = Double.MaxValue : maxZ = Double.MinValue
        totalSignedVolume = 0.0 : triCount = 0

        ' 84 bytes is the smallest binary STL (80-byte header plus count). Shorter input is
        ' rejected for both formats, so a very small ASCII file yields no geometry.
        If bytes Is Nothing OrElse bytes.Length < 84 Then Return

        Dim isBinary = False
        ' Bytes 80..83 of a binary STL hold the little-endian triangle count, and each record is
        ' 50 bytes (normal, three vertices as nine floats, 2 attribute bytes). For example, 1000
        ' triangles give 84 + 50000 = 50084 bytes.
        Dim binaryTriCount = BitConverter.ToUInt32(bytes, 80)
        Dim expectedBinarySize = 84L + binaryTriCount * 50L

        ' Size agreement is tested before the text header, so a binary file whose header begins
        ' with "solid" is still read as binary. The 500-byte slack accepts files with a few extra
        ' or missing bytes; missing ones end the loop at the first incomplete record.
        If Math.Abs(bytes.Length - expectedBinarySize) < 500 Then
            isBinary = True : triCount = CInt(binaryTriCount)
        Else
            ' Only the first 80 bytes are decoded, with a UTF-8 byte-order mark and leading
            ' whitespace removed, and the test is case-insensitive. Anything not starting with
            ' solid falls back to binary, with the count clamped to the whole records after byte
            ' 84; for example, 10,000 bytes allow (10000 - 84) \ 50 = 198 triangles.
            Dim header = System.Text.Encoding.UTF8.GetString(bytes, 0, Math.Min(bytes.Length, 80)).TrimStart(ChrW(&HFEFF)).TrimStart()
            If header.ToLower().StartsWith("solid") Then isBinary = False Else isBinary = True : triCount = CInt(Math.Min(binaryTriCount, CUInt((bytes.Length - 84) \ 50)))
        End If

        If isBinary Then
            positions.Capacity = Math.Max(3, triCount * 3)
            ' Vertex data starts 12 bytes into each record. The stored facet normal (bytes 0..11)
            ' and the attribute bytes (48..49) are skipped, and normals are later rebuilt from the
            ' vertices.
            Dim offset = 84
            For i As Integer = 0 To triCount - 1
                ' Stops on a truncated record. triCount is not reduced here, and
                ' positions.Count \ 3 is the number actually read.
                If offset + 50 > bytes.Length Then Exit For
                Dim x1 As Double = BitConverter.ToSingle(bytes, offset + 12)
                Dim y1 As Double = BitConverter.ToSingle(bytes, offset + 16)
                Dim z1 As Double = BitConverter.ToSingle(bytes, offset + 20)
                Dim x2 As Double = BitConverter.ToSingle(bytes, offset + 24)
                Dim y2 As Double = BitConverter.ToSingle(bytes, offset + 28)
                Dim z2 As Double = BitConverter.ToSingle(bytes, offset + 32)
                Dim x3 As Double = BitConverter.ToSingle(bytes, offset + 36)
                Dim y3 As Double = BitConverter.ToSingle(bytes, offset + 40)
                Dim z3 As Double = BitConverter.ToSingle(bytes, offset + 44)
                positions.Add(New Point3D(x1, y1, z1))
                positions.Add(New Point3D(x2, y2, z2))
                positions.Add(New Point3D(x3, y3, z3))
                UpdateBounds(x1, y1, z1, minX, maxX, minY, maxY, minZ, maxZ)
                UpdateBounds(x2, y2, z2, minX, maxX, minY, maxY, minZ, maxZ)
                UpdateBounds(x3, y3, z3, minX, maxX, minY, maxY, minZ, maxZ)
                ' Scalar triple product of the three vertices divided by six, i.e. the signed
                ' volume of the tetrahedron with the origin. Outward-wound triangles add positive
                ' volume, so the sign of the total follows the winding; ProcessStlBytes uses its
                ' magnitude.
                totalSignedVolume += (x1 * (y2 * z3 - y3 * z2) + x2 * (y3 * z1 - y1 * z3) + x3 * (y1 * z2 - y2 * z1)) / 6.0
                offset += 50
            Next
        Else
            ' ASCII path: the whole buffer is decoded as ASCII and split on CR and LF with empty
            ' entries dropped, so both line-ending styles work. Only lines starting with vertex
            ' are used; facet, normal, loop and end lines are ignored.
            Dim lines = System.Text.Encoding.ASCII.GetString(bytes).Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim triVerts = New List(Of Point3D)()
            For Each lRaw In lines
                Dim l = lRaw.Trim()
                If l.StartsWith("vertex", StringComparison.OrdinalIgnoreCase) Then
                    Dim parts = l.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    If parts.Length >= 4 Then
                        Dim x As Double, y As Double, z As Double
                        ' Numbers are parsed with the invariant culture, so a decimal point works
                        ' regardless of the machine locale. A vertex line whose three values do
                        ' not all parse is skipped without resetting the pending triangle, so the
                        ' next good vertex completes it.
                        If Double.TryParse(parts(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, x) AndAlso
                           Double.TryParse(parts(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, y) AndAlso
                           Double.TryParse(parts(3), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, z) Then
                            triVerts.Add(New Point3D(x, y, z))
                            UpdateBounds(x, y, z, minX, maxX, minY, maxY, minZ, maxZ)
                            ' Triangles are formed from every three consecutive parsed vertices,
                            ' regardless of facet grouping. A trailing group of one or two
                            ' vertices never reaches positions, although it has already widened
                            ' the bounds.
                            If triVerts.Count = 3 Then
                                positions.AddRange(triVerts)
                                Dim a = triVerts(0), b = triVerts(1), c = triVerts(2)
                                ' Same triple-product volume as the binary branch, with a, b and c
                                ' in place of vertices 1, 2 and 3.
                                totalSignedVolume += (a.X * (b.Y * c.Z - c.Y * b.Z) + b.X * (c.Y * a.Z - a.Y * c.Z) + c.X * (a.Y * b.Z - b.Y * a.Z)) / 6.0
                                triVerts.Clear()
                                triCount += 1
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ' ===================== MULTI-POINT SPECULAR MATCAP HELPER =====================
    ' Generates spherical matcap textures for the gold and diamond materials,
    ' with multiple specular highlight spots and a bright rim.
    Private Shared _cachedGoldMatCap As ImageBrush = Nothing
    Private Shared _cachedDiamondMatCap As ImageBrush = Nothing
    ''' <summary>
    ''' One lock serialises the creation of both matcap brushes. Each brush is built once, frozen
    ''' and then returned to every later caller, and freezing allows the same instance to be used
    ''' from any thread.
    ''' </summary>
    Private Shared ReadOnly _matCapLock As New Object()

    ''' <summary>
    ''' Builds a 256×256 BGRA gold matcap. Each pixel is treated as a point on a unit hemisphere
    ''' facing the viewer, and its colour is layered from base gold, darker reflection bands, a
    ''' bright horizontal banner, two highlight spots and a brightened rim. BuildRealisticModelGroup
    ''' samples it with texture coordinates derived from vertex normals.
    ''' </summary>
    Private Shared Function GetGoldMatCapBrush() As ImageBrush
        SyncLock _matCapLock
            If _cachedGoldMatCap IsNot Nothing Then Return _cachedGoldMatCap
            Const size As Integer = 256
            Dim pixels(size * size * 4 - 1) As Byte

            For py As Integer = 0 To size - 1
                ' Maps pixel centres to -1..1 with +Y up: row 0 gives 127.5 / 127.5 = 1 and row
                ' 255 gives -1. nx does the same from left to right, so the unit disc touches all
                ' four edges of the square.
                Dim ny = (size / 2.0 - 0.5 - py) / (size / 2.0 - 0.5)
                For px As Integer = 0 To size - 1
                    Dim nx = (px - size / 2.0 + 0.5) / (size / 2.0 - 0.5)
                    Dim d2 = nx * nx + ny * ny
                    Dim dist = Math.Sqrt(d2)
                    ' nz is the hemisphere height and is zero outside the unit disc.
                    ' surfaceNormalX/Y scale the offset by 2·nz, which is largest near radius 0.71
                    ' and falls to zero at the centre and at the edge.
                    Dim nz = If(d2 < 1.0, Math.Sqrt(1.0 - d2), 0.0)
                    Dim surfaceNormalX = 2.0 * nz * nx
                    Dim surfaceNormalY = 2.0 * nz * ny

                    Dim bR = 224.0, bG = 174.0, bB = 52.0
                    Dim specMid = Math.Exp(-Math.Pow((ny + 0.12 * nx + 0.08) / 0.16, 2))
                    Dim specHigh = Math.Exp(-Math.Pow((surfaceNormalY - 0.18 * surfaceNormalX + 0.22) / 0.2, 2))
                    Dim specCenter = Math.Exp(-Math.Pow((dist - 0.76) / 0.11, 2))
                    ' Three Gaussian terms are summed and capped at 1: a tilted horizontal band, a
                    ' band in the scaled-normal space and a ring near radius 0.76. The result
                    ' pulls the base gold toward dark brown; where none of them applies, the pixel
                    ' keeps (224, 174, 52).
                    Dim blend = Math.Min(1.0, specMid * 0.58 + specHigh * 0.42 + specCenter * 0.48)
                    bR = bR * (1.0 - blend) + 92.0 * blend
                    bG = bG * (1.0 - blend) + 58.0 * blend
                    bB = bB * (1.0 - blend) + 10.0 * blend

                    ' The banner peaks at ny = -0.52 and fades as |nx| grows, vanishing beyond
                    ' |nx| ≈ 1.11. At most 55% of it is mixed toward light gold.
                    Dim banner = Math.Exp(-Math.Pow((ny + 0.52) / 0.26, 2)) * (1.0 - Math.Min(1.0, Math.Abs(nx) * 0.9))
                    bR = bR * (1.0 - banner * 0.55) + 244.0 * (banner * 0.55)
                    bG = bG * (1.0 - banner * 0.55) + 196.0 * (banner * 0.55)
                    bB = bB * (1.0 - banner * 0.55) + 74.0 * (banner * 0.55)

                    ' Main highlight centred at (-0.28, 0.48). A wide and a tight Gaussian are
                    ' combined and capped at 1, and each channel moves that fraction of the way
                    ' toward near-white, so the centre of the spot reaches (255, 246, 225).
                    Dim probeR = (nx + 0.28) ^ 2 + (ny - 0.48) ^ 2
                    Dim probeBBig = Math.Exp(-probeR / 0.14)
                    Dim probeBCore = Math.Exp(-probeR / 0.032)
                    bR += (255.0 - bR) * Math.Min(1.0, probeBBig * 0.78 + probeBCore * 0.95)
                    bG += (246.0 - bG) * Math.Min(1.0, probeBBig * 0.75 + probeBCore * 0.95)
                    bB += (225.0 - bB) * Math.Min(1.0, probeBBig * 0.55 + probeBCore * 0.92)

                    ' A weaker secondary highlight at (0.52, 0.22); at its centre, red moves 62%
                    ' of the way to 255 and blue 45% of the way to 155.
                    Dim secProbe = (nx - 0.52) ^ 2 + (ny - 0.22) ^ 2
                    Dim probeB2 = Math.Exp(-secProbe / 0.09)
                    bR += (255.0 - bR) * (probeB2 * 0.62)
                    bG += (232.0 - bG) * (probeB2 * 0.58)
                    bB += (155.0 - bB) * (probeB2 * 0.45)

                    ' Beyond radius 0.82 the colour is blended up to 50% toward bright gold,
                    ' reaching the full 50% at radius 1.0. This also covers the square's corners
                    ' outside the disc.
                    If dist > 0.82 Then
                        Dim fr = Math.Min(1.0, (dist - 0.82) / 0.18)
                        bR = bR * (1.0 - fr * 0.5) + 248.0 * (fr * 0.5)
                        bG = bG * (1.0 - fr * 0.5) + 204.0 * (fr * 0.5)
                        bB = bB * (1.0 - fr * 0.5) + 88.0 * (fr * 0.5)
                    End If

                    ' Channels are written in B, G, R, A order to match Bgra32. Each is clamped to
                    ' 0..255 before conversion, and alpha is always opaque.
                    Dim idx = (py * size + px) * 4
                    pixels(idx) = CByte(Math.Max(0, Math.Min(255, CInt(bB))))
                    pixels(idx + 1) = CByte(Math.Max(0, Math.Min(255, CInt(bG))))
                    pixels(idx + 2) = CByte(Math.Max(0, Math.Min(255, CInt(bR))))
                    pixels(idx + 3) = 255
                Next
            Next

            ' The bitmap is frozen before being wrapped, so the brush itself can be frozen.
            ' Relative units with Fill stretch the texture over the 0..1 texture coordinate range
            ' that the meshes supply.
            Dim wb = New System.Windows.Media.Imaging.WriteableBitmap(size, size, 96, 96, System.Windows.Media.PixelFormats.Bgra32, Nothing)
            wb.WritePixels(New System.Windows.Int32Rect(0, 0, size, size), pixels, size * 4, 0)
            wb.Freeze()
            Dim brush = New ImageBrush(wb)
            brush.ViewportUnits = BrushMappingMode.RelativeToBoundingBox
            brush.Stretch = Stretch.Fill
            brush.Freeze()
            _cachedGoldMatCap = brush
            Return _cachedGoldMatCap
        End SyncLock
    End Function

    ''' <summary>
    ''' Built the same way as the gold matcap, but the colour comes from an angular-and-radial
    ''' interference pattern sorted into five tones, then brightened toward white near the centre.
    ''' </summary>
    Private Shared Function GetDiamondMatCapBrush() As ImageBrush
        SyncLock _matCapLock
            If _cachedDiamondMatCap IsNot Nothing Then Return _cachedDiamondMatCap
            Const size As Integer = 256
            Dim pixels(size * size * 4 - 1) As Byte

            For py As Integer = 0 To size - 1
                Dim ny = (size / 2.0 - 0.5 - py) / (size / 2.0 - 0.5)
                For px As Integer = 0 To size - 1
                    Dim nx = (px - size / 2.0 + 0.5) / (size / 2.0 - 0.5)
                    Dim dist = Math.Sqrt(nx * nx + ny * ny)

                    ' Faceted Brilliant Diamond Reflection Hash
                    Dim angle = Math.Atan2(ny, nx)
                    ' With 8 and 12 angular lobes that shift with radius, facetCombined lies in
                    ' -1..1. Values above 0.35 become white, values below -0.38 dark blue-grey,
                    ' 0.12..0.35 pale blue and -0.38..-0.15 pale violet; the gap from -0.15 to
                    ' 0.12 keeps the default ice white.
                    Dim facetHash1 = Math.Cos(angle * 8.0 + dist * 10.0)
                    Dim facetHash2 = Math.Sin(angle * 12.0 - dist * 14.0)
                    Dim facetCombined = facetHash1 * 0.55 + facetHash2 * 0.45

                    Dim dR = 236.0, dG = 244.0, dB = 255.0
                    If facetCombined > 0.35 Then
                        dR = 255.0 : dG = 255.0 : dB = 255.0
                    ElseIf facetCombined < -0.38 Then
                        dR = 72.0 : dG = 88.0 : dB = 112.0
                    ElseIf facetCombined > 0.12 AndAlso facetCombined <= 0.35 Then
                        dR = 195.0 : dG = 235.0 : dB = 255.0
                    ElseIf facetCombined < -0.15 AndAlso facetCombined >= -0.38 Then
                        dR = 248.0 : dG = 232.0 : dB = 255.0
                    End If

                    ' Centre glow: at dist 0 each channel moves 75% of the way to 255. At dist
                    ' 0.5, bAcc is about exp(-2.08) ≈ 0.125, so the channels move only about 9%.
                    Dim bAcc = Math.Exp(-dist * dist / 0.12)
                    dR += (255.0 - dR) * (bAcc * 0.75)
                    dG += (255.0 - dG) * (bAcc * 0.75)
                    dB += (255.0 - dB) * (bAcc * 0.75)

                    Dim idx = (py * size + px) * 4
                    pixels(idx) = CByte(Math.Max(0, Math.Min(255, CInt(dB))))
                    pixels(idx + 1) = CByte(Math.Max(0, Math.Min(255, CInt(dG))))
                    pixels(idx + 2) = CByte(Math.Max(0, Math.Min(255, CInt(dR))))
                    pixels(idx + 3) = 255
                Next
            Next

            Dim wb = New System.Windows.Media.Imaging.WriteableBitmap(size, size, 96, 96, System.Windows.Media.PixelFormats.Bgra32, Nothing)
            wb.WritePixels(New System.Windows.Int32Rect(0, 0, size, size), pixels, size * 4, 0)
            wb.Freeze()
            Dim brush = New ImageBrush(wb)
            brush.ViewportUnits = BrushMappingMode.RelativeToBoundingBox
            brush.Stretch = Stretch.Fill
            brush.Freeze()
            _cachedDiamondMatCap = brush
            Return _cachedDiamondMatCap
        End SyncLock
    End Function

    ' ===================== DATA-SCIENCE CROWN DIAMOND DETECTION =====================
    ' Detects high-density clustering of actually-uploaded mesh tips in the Top Crown region
    ' so that 3D brilliant diamonds are ONLY placed where actual physical geometry exists,
    ' preventing theoretical grid extrapolation from cutting into bands, shanks, or edges.
    Private Shared Function DetectCrownDiamondSeats(transformedVerts As Point3D(), tMinX As Double, tMaxX As Double, tMinY As Double, tMaxY As Double, tMinZ As Double, tMaxZ As Double, targetStoneCount As Integer) As List(Of (Center As Point3D, Normal As Vector3D, Radius As Double))
        ' Seat finder for GetOrPrepareGeometry, used when prong analysis yields fewer than four
        ' stones. It bins upper vertices into an XZ grid and turns dense cells into seats. It
        ' expects normalised display vertices centred on the origin with Y up, which is the scale
        ' its fixed cell and radius limits are tuned for.
        Dim verifiedStones As New List(Of (Center As Point3D, Normal As Vector3D, Radius As Double))
        If transformedVerts Is Nothing OrElse transformedVerts.Length = 0 Then Return verifiedStones

        ' Extents are floored at 1 so the ratios below stay finite for flat or degenerate input.
        Dim height = Math.Max(1.0, tMaxY - tMinY)
        Dim width = Math.Max(1.0, tMaxX - tMinX)
        Dim depth = Math.Max(1.0, tMaxZ - tMinZ)

        ' Top Crown focus zone: base top setting cups are significantly higher than the overall height
        Dim crownRimY = tMinY + height * 0.63
        ' Cell size is width / 9.5, clamped to 2.8..5.2. For the 100-unit normalised width, 100 /
        ' 9.5 ≈ 10.5, so the 5.2 cap applies.
        Dim cellSize = Math.Max(2.8, Math.Min(5.2, width / 9.5))
        Dim clusterDict As New Dictionary(Of Long, (SumX As Double, SumZ As Double, MaxY As Double, Count As Integer))

        ' Step 3 visits only the first vertex of each triangle, so a cell's Count is a triangle
        ' count, which is what the minimum of 4 below refers to.
        For i As Integer = 0 To transformedVerts.Length - 1 Step 3
            Dim p = transformedVerts(i)
            If p.Y >= crownRimY Then
                ' Distance from the origin in the XZ plane. It depends on the vertices being
                ' centred on the origin.
                Dim r = Math.Sqrt(p.X * p.X + p.Z * p.Z)
                ' Exclude central pinnacle prongs to prevent dropping seats on protruding tiny spikes
                If r >= height * 0.36 Then
                    ' Indices are offset by 1000 and packed into one Long as (gx + 1000) shifted
                    ' left 20 bits, OR (gz + 1000). At this scale they stay small; for example, x
                    ' = 50 with tMinX = -50 and cell 5.2 gives gx = 19.
                    Dim gx = CInt(Math.Floor((p.X - tMinX) / cellSize))
                    Dim gz = CInt(Math.Floor((p.Z - tMinZ) / cellSize))
                    Dim key As Long = (CLng(gx + 1000) << 20) Or CLng(gz + 1000)
                    ' Each cell accumulates X and Z sums for a centroid, the highest Y for the
                    ' seat height, and a count. Tuple values are immutable, so the entry is
                    ' replaced rather than updated in place.
                    If clusterDict.ContainsKey(key) Then
                        Dim current = clusterDict(key)
                        Dim newMaxY = Math.Max(current.MaxY, p.Y)
                        clusterDict(key) = (current.SumX + p.X, current.SumZ + p.Z, newMaxY, current.Count + 1)
                    Else
                        clusterDict(key) = (p.X, p.Z, p.Y, 1)
                    End If
                End If
            End If
        Next

        Dim candidateSeats As New List(Of (Center As Point3D, Normal As Vector3D, Radius As Double, TotalDensity As Double))
        ' Every fallback seat gets the same radius: 0.44 of the cell size, clamped to 1.45..2.45.
        ' For example, 5.2 × 0.44 = 2.288.
        Dim estimatedRadius = Math.Max(1.45, Math.Min(2.45, cellSize * 0.44))

        For Each kvp In clusterDict
            Dim data = kvp.Value
            ' Minimum density threshold requirement of at least 4 physical triangles at this grid coordinate
            If data.Count >= 4 Then
                Dim cx = data.SumX / data.Count
                Dim cz = data.SumZ / data.Count
                ' The seat centre sits 38% of a radius below the cell's highest vertex, so the
                ' stone sinks into the metal rather than resting on top of it.
                Dim cy = data.MaxY - (estimatedRadius * 0.38)
                ' The normal leans outward by the seat's X and Z, with a Y component of at least
                ' 15 keeping it mostly upward. For example, a seat at (20, 40, 10) gives (11, 40,
                ' 4.5) before normalising.
                Dim n = New Vector3D(cx * 0.55, Math.Max(15.0, cy), cz * 0.45)
                If n.LengthSquared > 0.0001 Then n.Normalize() Else n = New Vector3D(0, 1, 0)
                ' The score favours higher cells and adds 0.15 per triangle up to 30, so density
                ' adds at most 4.5 units.
                Dim totalScore = data.MaxY + Math.Min(30, data.Count) * 0.15
                candidateSeats.Add((New Point3D(cx, cy, cz), n, estimatedRadius, totalScore))
            End If
        Next

        ' Limit to target seat counts per type layer, ranking by maximal physical height and vertex density
        Dim limit = If(targetStoneCount > 0, Math.Max(18, Math.Min(60, targetStoneCount + 6)), 28)
        ' The hint is widened by six and clamped to 18..60, so the default hint of 25 keeps the 31
        ' best-scoring cells. When fewer cells qualify, all of them are kept.
        For Each cand In candidateSeats.OrderByDescending(Function(x) x.TotalDensity).Take(limit)
            verifiedStones.Add((cand.Center, cand.Normal, cand.Radius))
        Next

        Return verifiedStones
    End Function

    ' ===================== DATA-SCIENCE FACETED DIAMOND BRILLIANT PRIMITIVE BUILDER =====================
    ' Generates a crisp, multi-faceted 3D brilliant diamond pavilion & table geometry array using normalized vector mapping planes.
    Private Shared Sub AppendBrilliantDiamondMesh(diamondMesh As MeshGeometry3D, center As Point3D, normal As Vector3D, radius As Double)
        ' Appends one stone of 40 flat-shaded triangles to diamondMesh: 10 segments, each with a
        ' table, two crown facets and a pavilion facet. Each triangle gets its own three vertices,
        ' so every call adds 120 positions, normals and texture coordinates while keeping the
        ' existing content.
        Dim surfaceNormal = normal
        If surfaceNormal.LengthSquared < 0.0001 Then surfaceNormal = New Vector3D(0, 1, 0) Else surfaceNormal.Normalize()

        ' The reference axis switches to X when the normal is nearly vertical, so the cross
        ' product never collapses. uAxis and vAxis then form an orthonormal frame in the girdle
        ' plane.
        Dim ref = If(Math.Abs(surfaceNormal.Y) < 0.9, New Vector3D(0, 1, 0), New Vector3D(1, 0, 0))
        Dim uAxis = Vector3D.CrossProduct(surfaceNormal, ref)
        uAxis.Normalize()
        Dim vAxis = Vector3D.CrossProduct(surfaceNormal, uAxis)
        vAxis.Normalize()

        ' Proportions relative to the girdle radius: the table ring is 56% of it and sits 36% of
        ' it above the centre, and the culet lies 55% of it below. For radius 2 that means a 1.12
        ' table ring, 0.72 up and 1.1 down.
        Dim tableRadius = radius * 0.56
        Dim girdleHeight = radius * 0.36
        Dim pavilionHeight = radius * 0.55

        Dim tableCenter = center + surfaceNormal * girdleHeight
        Dim culetPoint = center - surfaceNormal * pavilionHeight

        Dim topPts(9), girdlePts(9) As Point3D
        For i As Integer = 0 To 9
            Dim angle = 2.0 * Math.PI * i / 10.0
            Dim cosTheta = Math.Cos(angle)
            Dim sinTheta = Math.Sin(angle)
            Dim radialVec = uAxis * cosTheta + vAxis * sinTheta
            topPts(i) = tableCenter + radialVec * tableRadius
            girdlePts(i) = center + radialVec * radius
        Next

        ' Appends one flat-shaded facet with a matcap texture coordinate biased per facet
        Dim appendTri = Sub(p1 As Point3D, p2 As Point3D, p3 As Point3D, bias As Double)
                            ' Each facet's normal follows its own winding; a degenerate facet
                            ' reuses the stone normal.
                            Dim faceN = Vector3D.CrossProduct(p2 - p1, p3 - p1)
                            If faceN.LengthSquared > 0.0000001 Then faceN.Normalize() Else faceN = surfaceNormal
                            Dim baseIndex = diamondMesh.Positions.Count
                            diamondMesh.Positions.Add(p1)
                            diamondMesh.Positions.Add(p2)
                            diamondMesh.Positions.Add(p3)
                            diamondMesh.Normals.Add(faceN)
                            diamondMesh.Normals.Add(faceN)
                            diamondMesh.Normals.Add(faceN)
                            ' All three vertices share one texture coordinate derived from the
                            ' facet normal plus a bias, so each facet samples a single matcap
                            ' tone. For example, a normal of (0.5, 0.5, 0.7) with bias 0.08 gives
                            ' u = 0.5 + 0.225 + 0.08 = 0.805 and v = 0.5 - 0.225 - 0.08 = 0.195.
                            Dim uCoord = Math.Max(0.02, Math.Min(0.98, 0.5 + 0.45 * faceN.X + bias))
                            Dim vCoord = Math.Max(0.02, Math.Min(0.98, 0.5 - 0.45 * faceN.Y - bias))
                            Dim uv = New System.Windows.Point(uCoord, vCoord)
                            diamondMesh.TextureCoordinates.Add(uv)
                            diamondMesh.TextureCoordinates.Add(uv)
                            diamondMesh.TextureCoordinates.Add(uv)
                            diamondMesh.TriangleIndices.Add(baseIndex)
                            diamondMesh.TriangleIndices.Add(baseIndex + 1)
                            diamondMesh.TriangleIndices.Add(baseIndex + 2)
                        End Sub

        For i As Integer = 0 To 9
            Dim nxtIdx = (i + 1) Mod 10
            ' The bias sign alternates between neighbouring segments, so adjacent crown facets
            ' sample different matcap tones.
            Dim uvBias = If(i Mod 2 = 0, 0.08, -0.08)

            ' Appending clean triangle table, crown and pavilion facets
            appendTri(tableCenter, topPts(i), topPts(nxtIdx), 0)
            appendTri(topPts(i), girdlePts(i), topPts(nxtIdx), uvBias)
            appendTri(topPts(nxtIdx), girdlePts(i), girdlePts(nxtIdx), -uvBias)
            appendTri(girdlePts(nxtIdx), girdlePts(i), culetPoint, uvBias * 0.5)
        Next
    End Sub

    ' ===================== INTERNAL PREPARED JEWELERY GEOMETRY DETERMINISTIC CACHE ENGINE =====================
    ' High-performance singleton snapshot cache guaranteeing programmatic pre-processing only ONCE per STL geometry load
    ' Drastically minimizing CPU thread consumption & saving GC/RAM allocations
    Private Class PreparedJewelleryGeometry
        ''' <summary>
        ''' The List instance that was prepared; it is compared by reference as the cache key.
        ''' </summary>
        Public Property SourcePositions As List(Of Point3D)
        ''' <summary>
        ''' Normalised display vertices, three per triangle, in the same order as SourcePositions.
        ''' </summary>
        Public Property DispVerts As Point3D()
        ''' <summary>
        ''' Welding keys from the unrotated source coordinates, one per vertex; vertices with equal
        ''' keys share one smoothed normal when rendering.
        ''' </summary>
        Public Property RawVertexKeys As Long()
        ''' <summary>
        ''' Stone seats in normalised display space: centre, unit normal and girdle radius.
        ''' </summary>
        Public Property VerifiedStones As List(Of (Center As Point3D, Normal As Vector3D, Radius As Double))
        ''' <summary>
        ''' Bounds of DispVerts after normalisation; the largest axis spans -50..50.
        ''' </summary>
        Public Property CMinX As Double
        Public Property CMaxX As Double
        Public Property CMinY As Double
        Public Property CMaxY As Double
        Public Property CMinZ As Double
        Public Property CMaxZ As Double
        ''' <summary>
        ''' True when the Y/Z swap for flat pieces was applied.
        ''' </summary>
        Public Property FlatStud As Boolean
    End Class

    ''' <summary>
    ''' A single cached entry: preparing a different List replaces it. A hit needs the very same
    ''' List instance, so each fresh parse prepares again, and the stone hint is not part of the
    ''' key.
    ''' </summary>
    Private Shared _cachedPreparedGeometry As PreparedJewelleryGeometry = Nothing
    Private Shared ReadOnly _prepLock As New Object()

    ''' <summary>
    ''' Prepares a parsed mesh for rendering. It computes welding keys, reorients flat or low
    ''' pieces, rasterises a top-down height map to find raised prong tips, validates stone seats
    ''' between them, sinks the tips, then centres and scales the mesh to a 100-unit box. All of
    ''' this runs inside the lock, so concurrent callers wait instead of repeating the work.
    ''' </summary>
    Private Shared Function GetOrPrepareGeometry(positions As List(Of Point3D), minX As Double, maxX As Double, minY As Double, maxY As Double, minZ As Double, maxZ As Double, stoneCountHint As Integer) As PreparedJewelleryGeometry
        SyncLock _prepLock
            ' On a hit the bounds and hint arguments are ignored and the earlier result is
            ' returned as is.
            If _cachedPreparedGeometry IsNot Nothing AndAlso Object.ReferenceEquals(_cachedPreparedGeometry.SourcePositions, positions) Then
                Return _cachedPreparedGeometry
            End If

            ' Counts whole triangles actually present in positions, which can be fewer than the
            ' header count of a truncated binary file.
            Dim positionCount = positions.Count
            Dim triCount = positionCount \ 3

        ' Pre-cache raw unrotated welded keys to avoid double catalog hashing during 3D coordinate transforms
        Dim rawKeys As Long() = New Long(positionCount - 1) {}
        For p = 0 To positionCount - 1
            Dim rawPt = positions(p)
            ' Coordinates are quantised to 1/200 of a unit and offset by a million to stay
            ' positive, then combined by shift and XOR. Vertices that round to the same step share
            ' a key; for example, X of 1.0 and 1.002 both give 1000200.
            Dim qx = CLng(Math.Round(rawPt.X * 200.0)) + 1000000L
            Dim qy = CLng(Math.Round(rawPt.Y * 200.0)) + 1000000L
            Dim qz = CLng(Math.Round(rawPt.Z * 200.0)) + 1000000L
            rawKeys(p) = (qx << 42) Xor (qy << 21) Xor qz
        Next

        ' Circular Design Physical Axis Orientation Sorting Alignment Logic
        Dim w = maxX - minX
        Dim h = maxY - minY
        Dim d = maxZ - minZ
        ' Orientation test on the raw extents. fY applies when depth is under a quarter of the
        ' larger of width and height; fZ applies when fY does not and height is under three
        ' quarters of the smaller of width and depth. For example, 20×18×3 gives fY and 20×10×20
        ' gives fZ.
        Dim fY = (d < Math.Max(w, h) * 0.25)
        Dim fZ = (Not fY AndAlso h < Math.Min(w, d) * 0.75)
        Dim minX2 = Double.MaxValue, maxX2 = Double.MinValue, minY2 = Double.MaxValue, maxY2 = Double.MinValue, minZ2 = Double.MaxValue, maxZ2 = Double.MinValue
        Dim transformedVerts As Point3D() = New Point3D(positionCount - 1) {}
        For i = 0 To positionCount - 1
            Dim p = positions(i)
            Dim dP As Point3D
            ' fY swaps Y and Z; fZ maps old Z to Y and old Y to -Z. Either way, the analysis below
            ' treats +Y as the top of the piece.
            If fY Then
                dP = New Point3D(p.X, p.Z, p.Y)
            ElseIf fZ Then
                dP = New Point3D(p.X, p.Z, -p.Y)
            Else
                dP = New Point3D(p.X, p.Y, p.Z)
            End If
            transformedVerts(i) = dP
            UpdateBounds(dP.X, dP.Y, dP.Z, minX2, maxX2, minY2, maxY2, minZ2, maxZ2)
        Next

        ' Data-Science Diamond Detection Phase 1: Extrapolate grid columns/studs height analysis (using minimal padding offsets)
        Dim gridSize = Math.Max(0.1, Math.Min(0.22, (maxX2 - minX2) / 160.0))
        Dim gridW = CInt(Math.Ceiling((maxX2 - minX2) / gridSize)) + 16
        Dim gridD = CInt(Math.Ceiling((maxZ2 - minZ2) / gridSize)) + 16
        Dim heightGrid(gridW - 1, gridD - 1) As Double
        For gx = 0 To gridW - 1
            For gz = 0 To gridD - 1
                ' Cells start at -1e9 as an empty marker; the tests below treat anything under
                ' -1e8 as having no surface.
                heightGrid(gx, gz) = -1000000000.0
            Next
        Next
        ' Only triangles with at least one vertex in the upper part of the piece are rasterised:
        ' above 42% of the height for flat pieces and above 56% otherwise.
        Dim dataMinY = If(fY, minY2 + (maxY2 - minY2) * 0.42, minY2 + (maxY2 - minY2) * 0.56)
        For tIdx = 0 To triCount - 1
            Dim baseIdx = tIdx * 3
            If transformedVerts(baseIdx).Y < dataMinY AndAlso transformedVerts(baseIdx + 1).Y < dataMinY AndAlso transformedVerts(baseIdx + 2).Y < dataMinY Then
                Continue For
            End If
            ' Vertices are converted to fractional grid units, including the 8-cell padding, and
            ' the triangle's bounding box is clamped to the grid.
            Dim ux0 = (transformedVerts(baseIdx).X - minX2) / gridSize + 8.0, uz0 = (transformedVerts(baseIdx).Z - minZ2) / gridSize + 8.0
            Dim ux1 = (transformedVerts(baseIdx + 1).X - minX2) / gridSize + 8.0, uz1 = (transformedVerts(baseIdx + 1).Z - minZ2) / gridSize + 8.0
            Dim ux2 = (transformedVerts(baseIdx + 2).X - minX2) / gridSize + 8.0, uz2 = (transformedVerts(baseIdx + 2).Z - minZ2) / gridSize + 8.0
            Dim sUMinX = Math.Max(0, CInt(Math.Floor(Math.Min(ux0, Math.Min(ux1, ux2)))))
            Dim sUMaxX = Math.Min(gridW - 1, CInt(Math.Ceiling(Math.Max(ux0, Math.Max(ux1, ux2)))))
            Dim sUMinZ = Math.Max(0, CInt(Math.Floor(Math.Min(uz0, Math.Min(uz1, uz2)))))
            Dim sUMaxZ = Math.Min(gridD - 1, CInt(Math.Ceiling(Math.Max(uz0, Math.Max(uz1, uz2)))))
            ' Barycentric weights are computed at integer cell positions. Triangles seen edge-on
            ' from above have a near-zero denominator and are skipped. The -0.05 tolerance lets
            ' thin triangles still mark the cells they touch, and each cell keeps the highest
            ' interpolated Y.
            Dim denom2 = (uz1 - uz2) * (ux0 - ux2) + (ux2 - ux1) * (uz0 - uz2)
            If Math.Abs(denom2) > 0.000001 Then
                For gx = sUMinX To sUMaxX
                    For gz = sUMinZ To sUMaxZ
                        Dim λ1 = ((uz1 - uz2) * (gx - ux2) + (ux2 - ux1) * (gz - uz2)) / denom2
                        Dim λ2 = ((uz2 - uz0) * (gx - ux2) + (ux0 - ux2) * (gz - uz2)) / denom2
                        Dim λ3 = 1.0 - λ1 - λ2
                        If λ1 >= -0.05 AndAlso λ2 >= -0.05 AndAlso λ3 >= -0.05 Then
                            Dim topY = λ1 * transformedVerts(baseIdx).Y + λ2 * transformedVerts(baseIdx + 1).Y + λ3 * transformedVerts(baseIdx + 2).Y
                            If topY > heightGrid(gx, gz) Then heightGrid(gx, gz) = topY
                        End If
                    Next
                Next
            End If
        Next

        ' Find setting ring prong center coordinates of actual stones (High-precision Peak Detection)
        Dim potentialStones As New List(Of (pt As Point3D, baseY As Double))()
        ' Cells within seven of the border are skipped so the ±2 and ±5 windows stay inside the
        ' padded grid.
        For gx = 7 To gridW - 8
            For gz = 7 To gridD - 8
                Dim thisY = heightGrid(gx, gz)
                If thisY < -100000000.0 Then Continue For
                Dim isPeak = True
                ' A cell is a peak when no cell in its 5×5 neighbourhood is higher. Equal heights
                ' do not disqualify it, so a plateau can yield several candidates, which the 0.38
                ' merge below thins out.
                For dx = -2 To 2
                    For dz = -2 To 2
                        If Not (dx = 0 AndAlso dz = 0) AndAlso heightGrid(gx + dx, gz + dz) > thisY Then
                            isPeak = False
                            Exit For
                        End If
                    Next
                    If Not isPeak Then Exit For
                Next
                If isPeak Then
                    Dim neighborYs As New List(Of Double)(121)
                    ' Prominence test: of the up to 121 filled cells in the 11×11 window (more
                    ' than 10 are required), the sorted value at the first quartile is the local
                    ' base. The peak must rise more than 0.35 above it; for example, 40 filled
                    ' cells use the value at index 10.
                    For dx = -5 To 5
                        For dz = -5 To 5
                            If heightGrid(gx + dx, gz + dz) > -100000000.0 Then neighborYs.Add(heightGrid(gx + dx, gz + dz))
                        Next
                    Next
                    If neighborYs.Count > 10 Then
                        neighborYs.Sort()
                        Dim localBase = neighborYs(neighborYs.Count \ 4)
                        If thisY - localBase > 0.35 Then
                            ' gx - 8 + 0.5 removes the padding and moves to the cell centre. A
                            ' peak within 0.38 of an earlier one (0.1444 is 0.38 squared) is
                            ' dropped, so the earliest in scan order wins.
                            Dim cx = minX2 + (gx - 8 + 0.5) * gridSize, cz = minZ2 + (gz - 8 + 0.5) * gridSize
                            Dim isDupe = False
                            For pIdx = 0 To potentialStones.Count - 1
                                Dim ps = potentialStones(pIdx)
                                If (ps.pt.X - cx) * (ps.pt.X - cx) + (ps.pt.Z - cz) * (ps.pt.Z - cz) < 0.1444 Then
                                    isDupe = True
                                    Exit For
                                End If
                            Next
                            If Not isDupe Then potentialStones.Add((New Point3D(cx, thisY, cz), localBase))
                        End If
                    End If
                End If
            Next
        Next

        ' Step 2: Enclosure Validation (Locate at least two metallic setting cups spanning the stone)
        Dim validatedStones As New List(Of (score As Double, pt As Point3D, rad As Double))()
        ' Validation needs at least four prong tips; every grid cell is then tried as a possible
        ' stone centre.
        If potentialStones.Count >= 4 Then
            For gx = 7 To gridW - 8
                For gz = 7 To gridD - 8
                    Dim cx = minX2 + (gx - 8 + 0.5) * gridSize, cz = minZ2 + (gz - 8 + 0.5) * gridSize
                    ' nearestDistSq holds the plain distance to the nearest tip, not its square.
                    ' Tips 0.44..1.38 from the cell count as enclosing, and the cell must be at
                    ' least 0.44 from every tip.
                    Dim nearestDistSq = Double.MaxValue
                    Dim enclosingProngs As New List(Of (pt As Point3D, baseY As Double))()
                    For pIdx = 0 To potentialStones.Count - 1
                        Dim ps = potentialStones(pIdx)
                        Dim distSq = (ps.pt.X - cx) * (ps.pt.X - cx) + (ps.pt.Z - cz) * (ps.pt.Z - cz)
                        Dim distVal = Math.Sqrt(distSq)
                        If distVal < nearestDistSq Then nearestDistSq = distVal
                        If distVal >= 0.44 AndAlso distVal <= 1.38 Then enclosingProngs.Add(ps)
                    Next
                    If nearestDistSq >= 0.44 AndAlso enclosingProngs.Count >= 2 Then
                        ' Check directional symmetric coverage (dot product < -0.35)
                        Dim hasSymmetric = False
                        ' Requires at least one pair of enclosing tips on roughly opposite sides:
                        ' the cosine between their directions from the cell must be below -0.35,
                        ' which means more than about 110 degrees apart.
                        For pi = 0 To enclosingProngs.Count - 1
                            Dim dx1 = enclosingProngs(pi).pt.X - cx
                            Dim dz1 = enclosingProngs(pi).pt.Z - cz
                            Dim dist1 = Math.Sqrt(dx1 * dx1 + dz1 * dz1)
                            For pj = pi + 1 To enclosingProngs.Count - 1
                                Dim dx2 = enclosingProngs(pj).pt.X - cx
                                Dim dz2 = enclosingProngs(pj).pt.Z - cz
                                Dim dist2 = Math.Sqrt(dx2 * dx2 + dz2 * dz2)
                                If dist1 > 0.00001 AndAlso dist2 > 0.00001 AndAlso (dx1 * dx2 + dz1 * dz2) / (dist1 * dist2) < -0.35 Then
                                    hasSymmetric = True
                                    Exit For
                                End If
                            Next
                            If hasSymmetric Then Exit For
                        Next
                        If hasSymmetric Then
                            ' Averages of the enclosing tips: sumY is their mean top height and
                            ' sumRad their mean local base, not a radius. The tips' mean XZ
                            ' position must lie within 0.36 of the cell, so the cell sits near the
                            ' middle of its ring.
                            Dim sumX = 0.0, sumY = 0.0, sumRad = 0.0, sumZ = 0.0
                            For i = 0 To enclosingProngs.Count - 1
                                sumX += enclosingProngs(i).pt.X
                                sumY += enclosingProngs(i).pt.Y
                                sumRad += enclosingProngs(i).baseY
                                sumZ += enclosingProngs(i).pt.Z
                            Next
                            sumX /= enclosingProngs.Count
                            sumY /= enclosingProngs.Count
                            sumRad /= enclosingProngs.Count
                            sumZ /= enclosingProngs.Count
                            Dim offsetX = Math.Sqrt((sumX - cx) * (sumX - cx) + (sumZ - cz) * (sumZ - cz))
                            If offsetX <= 0.36 Then
                                ' Exclude pointed central finial tips: localized zScore drop
                                Dim zScore = heightGrid(gx, gz)
                                If zScore <= sumRad + 0.08 Then
                                    ' Quick local neighbor circle count threshold density verification (16 target points)
                                    Dim counter = 0, pSteps = 16
                                    ' Sixteen samples lie on a circle of 0.82 × the nearest-tip
                                    ' distance, converted to cells. At least 11 must find surface
                                    ' higher than 0.65 below the mean base, confirming a cup floor
                                    ' around the centre; for example, a nearest tip at 0.6 with
                                    ' 0.125 cells gives a radius of about 3.9 cells.
                                    Dim testRad = nearestDistSq * 0.82 / gridSize
                                    For s = 0 To pSteps - 1
                                        Dim theta = 2.0 * Math.PI * s / pSteps
                                        Dim tx = gx + CInt(Math.Round(Math.Cos(theta) * testRad)), tz = gz + CInt(Math.Round(Math.Sin(theta) * testRad))
                                        If tx >= 0 AndAlso tx < gridW AndAlso tz >= 0 AndAlso tz < gridD AndAlso heightGrid(tx, tz) > sumRad - 0.65 Then
                                            counter += 1
                                        End If
                                    Next
                                    If counter >= 11 Then
                                        ' Score: 2.5 per enclosing tip, plus twice the cell's
                                        ' depth below the tips (a fixed 4 for an empty cell), plus
                                        ' 0.4 per ring hit, minus 12 per unit of off-centre
                                        ' offset. The radius is 0.9 × the nearest-tip distance
                                        ' clamped to 0.56..0.95, and the table sits 48% of the way
                                        ' from mean base to mean tip height.
                                        Dim qualityScoreTar = If(zScore < -100000000.0, 4.0, (sumY - zScore) * 2.0)
                                        Dim totalScore2 = enclosingProngs.Count * 2.5 + qualityScoreTar - offsetX * 12.0 + counter * 0.4
                                        Dim minDim2 = Math.Max(0.56, Math.Min(0.95, nearestDistSq * 0.9))
                                        Dim topTableYTar = sumRad + (sumY - sumRad) * 0.48
                                        validatedStones.Add((totalScore2, New Point3D(cx, topTableYTar, cz), minDim2))
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End If

        ' Sorted by descending score, so the greedy pass below keeps the best candidate from any
        ' overlapping group.
        validatedStones.Sort(Function(a, b) b.score.CompareTo(a.score))

        ' Apply Strict Collision Exclusion minimum distance threshold (0.92 multiplier of pair radius sum)
        Dim finalStones As New List(Of (pt As Point3D, rad As Double))()
        ' A candidate is kept only if its XZ distance to every kept stone is at least 0.92 × the
        ' sum of their radii; for example, radii 0.8 and 0.7 need 1.38 of separation.
        For Each vs In validatedStones
            Dim collides = False
            For Each fs In finalStones
                Dim dX = fs.pt.X - vs.pt.X, dZ = fs.pt.Z - vs.pt.Z
                If Math.Sqrt(dX * dX + dZ * dZ) < (fs.rad + vs.rad) * 0.92 Then
                    collides = True
                    Exit For
                End If
            Next
            If Not collides Then finalStones.Add((vs.pt, vs.rad))
        Next

        ' Step 4: Pull vertices near prong tips down toward the local base to seat the gem into the setting cup.
        If potentialStones.Count > 0 AndAlso finalStones.Count > 0 Then
            ' Each upper vertex within 0.75 of a tip (0.5625 is 0.75 squared) and more than 0.1
            ' above that tip's base is pulled toward the base of the tip with the strongest
            ' weight, exp(-d²/0.1444), by at most 42%. For example, a vertex exactly on a tip at Y
            ' 5 with base 3 moves to 3 + 2 × 0.58 = 4.16. Detection is already finished at this
            ' point, so the pull does not affect it.
            For i = 0 To positionCount - 1
                Dim rv = transformedVerts(i)
                If rv.Y < dataMinY Then Continue For
                Dim totalW = 0.0, dY = rv.Y
                For sIdx = 0 To potentialStones.Count - 1
                    Dim sData = potentialStones(sIdx)
                    Dim dx = rv.X - sData.pt.X, dz = rv.Z - sData.pt.Z
                    Dim dSq = dx * dx + dz * dz
                    If dSq < 0.5625 AndAlso rv.Y > sData.baseY + 0.1 Then
                        Dim wval = Math.Exp(-dSq / 0.1444)
                        If wval > totalW Then
                            totalW = wval
                            dY = sData.baseY
                        End If
                    End If
                Next
                If totalW > 0.01 Then
                    Dim finalY = dY + (rv.Y - dY) * (1.0 - 0.42 * totalW)
                    transformedVerts(i) = New Point3D(rv.X, finalY, rv.Z)
                End If
            Next
        End If

        ' Map transformed vertices back to display orientation and compute their bounds
        Dim dispMinX = Double.MaxValue, dispMaxX = Double.MinValue, dispMinY = Double.MaxValue, dispMaxY = Double.MinValue, dispMinZ = Double.MaxValue, dispMaxZ = Double.MinValue
        Dim dispVerts As Point3D() = New Point3D(positionCount - 1) {}
        For i = 0 To positionCount - 1
            Dim rv = transformedVerts(i)
            ' Only the fY swap is undone here; vertices prepared under fZ keep the orientation
            ' used for the analysis.
            Dim dpt = If(fY, New Point3D(rv.X, rv.Z, rv.Y), rv)
            dispVerts(i) = dpt
            UpdateBounds(dpt.X, dpt.Y, dpt.Z, dispMinX, dispMaxX, dispMinY, dispMaxY, dispMinZ, dispMaxZ)
        Next

        ' Center the mesh on the origin and scale it to a 100-unit box
        Dim cMinX = dispMinX, cMaxX = dispMaxX, cMinY = dispMinY, cMaxY = dispMaxY, cMinZ = dispMinZ, cMaxZ = dispMaxZ
        Dim midX = (cMinX + cMaxX) * 0.5, midY = (cMinY + cMaxY) * 0.5, midZ = (cMinZ + cMaxZ) * 0.5
        ' The scale factor makes the largest extent exactly 100 units around the origin; for
        ' example, extents of 20×10×5 give a factor of 5 and X from -50 to 50. The 0.0001 floor
        ' avoids division by zero for a single point.
        Dim maxDim = Math.Max(0.0001, Math.Max(cMaxX - cMinX, Math.Max(cMaxY - cMinY, cMaxZ - cMinZ)))
        Dim normFac = 100.0 / maxDim
        Dim normMinX = Double.MaxValue, normMaxX = Double.MinValue, normMinY = Double.MaxValue, normMaxY = Double.MinValue, normMinZ = Double.MaxValue, normMaxZ = Double.MinValue
        For i = 0 To positionCount - 1
            Dim p = dispVerts(i)
            Dim nP = New Point3D((p.X - midX) * normFac, (p.Y - midY) * normFac, (p.Z - midZ) * normFac)
            dispVerts(i) = nP
            UpdateBounds(nP.X, nP.Y, nP.Z, normMinX, normMaxX, normMinY, normMaxY, normMinZ, normMaxZ)
        Next

        ' Step 5: Setting Cup Seat Anchor Pairing (Pair canonical centers to the original outer uploaded prong tips)
        Dim verifiedStones As New List(Of (Center As Point3D, Normal As Vector3D, Radius As Double))
        ' Prong-validated seats are used only when at least four survive. They receive the same
        ' swap, centring and scaling as the vertices, and their radius is multiplied by the same
        ' factor.
        If finalStones.Count >= 4 Then
            For Each fs In finalStones
                Dim stone = fs.pt
                Dim normCenter = If(fY, New Point3D(stone.X, stone.Z, stone.Y), stone)
                Dim normPt = New Point3D((normCenter.X - midX) * normFac, (normCenter.Y - midY) * normFac, (normCenter.Z - midZ) * normFac)
                ' Flat pieces get a straight +Z normal. Other pieces lean outward by X and Z with
                ' a Y component of at least 30, so their stones face mostly upward.
                Dim surfaceNormal = If(fY, New Vector3D(0, 0, 1), New Vector3D(normPt.X * 0.65, Math.Max(30.0, normPt.Y), normPt.Z * 0.45))
                If surfaceNormal.LengthSquared > 0.0001 Then surfaceNormal.Normalize() Else surfaceNormal = New Vector3D(0, 1, 0)
                verifiedStones.Add((normPt, surfaceNormal, fs.rad * normFac))
            Next
        ElseIf stoneCountHint > 0 Then
            ' Otherwise the density fallback runs on the normalised vertices, but only for a
            ' positive hint; with a hint of zero or less the piece has no stones.
            verifiedStones = DetectCrownDiamondSeats(dispVerts, normMinX, normMaxX, normMinY, normMaxY, normMinZ, normMaxZ, stoneCountHint)
        End If

            ' Store fully welded deterministic geometry structure and return pointer
            _cachedPreparedGeometry = New PreparedJewelleryGeometry() With {
                .SourcePositions = positions,
                .DispVerts = dispVerts,
                .RawVertexKeys = rawKeys,
                .VerifiedStones = verifiedStones,
                .CMinX = normMinX,
                .CMaxX = normMaxX,
                .CMinY = normMinY,
                .CMaxY = normMaxY,
                .CMinZ = normMinZ,
                .CMaxZ = normMaxZ,
                .FlatStud = fY
            }
            Return _cachedPreparedGeometry
        End SyncLock
    End Function

    ' ===================== LIGHTWEIGHT MODEL ASSEMBLY =====================
    ' Parses STL bytes and builds the 3D model group with a floor shadow plane.
    Public Shared Function BuildJewelryGeometryModel(bytes As Byte(), Optional stoneCountHint As Integer = 25) As Model3DGroup
        ' Returns Nothing instead of throwing when the input is short or parses to nothing. It
        ' builds with no rotation and a floor plane, and the diamond centres reported by the
        ' builder are discarded.
        If bytes Is Nothing OrElse bytes.Length < 84 Then Return Nothing
        Dim positions As List(Of Point3D) = Nothing
        Dim minX As Double = 0, maxX As Double = 0, minY As Double = 0, maxY As Double = 0, minZ As Double = 0, maxZ As Double = 0, triCount As Integer = 0, totalVol As Double = 0
        ParseStlGeometry(bytes, positions, minX, maxX, minY, maxY, minZ, maxZ, triCount, totalVol)
        If positions Is Nothing OrElse positions.Count = 0 Then Return Nothing
        Dim outCenters As List(Of Point3D) = Nothing
        Return BuildRealisticModelGroup(positions, minX, maxX, minY, maxY, minZ, maxZ, 0.0, 0.0, 0.0, True, stoneCountHint, outCenters)
    End Function

    ' ===================== REALISTIC MODEL BUILDER =====================
    ' Assembles the 3D Model3D group using pre-processed and cached geometry arrays,
    ' appending high-performance specular/emissive materials without CPU recalculations.
    Private Shared Function BuildRealisticModelGroup(positions As List(Of Point3D),
                                                      minX As Double, maxX As Double, minY As Double, maxY As Double, minZ As Double, maxZ As Double,
                                                      rotXDeg As Double, rotYDeg As Double, rotZDeg As Double,
                                                      includeShadowPlane As Boolean, stoneCountHint As Integer, ByRef outDiamondCenters As List(Of Point3D)) As Model3DGroup
        ' Geometry comes from the shared cache; the positions and bounds matter only when it has
        ' to be prepared.
        Dim geom = GetOrPrepareGeometry(positions, minX, maxX, minY, maxY, minZ, maxZ, stoneCountHint)
        Dim dispVerts = geom.DispVerts
        Dim rawKeys = geom.RawVertexKeys
        Dim positionCount = dispVerts.Length
        Dim triCount = positionCount \ 3

        ' Transform 3D points per requested rotation
        Dim transGrp As New Transform3DGroup()
        ' Rotations act about the origin of the normalised space and apply Z, then Y, then X,
        ' since a Transform3DGroup applies its children in order. Angles within 0.01 degrees are
        ' skipped, so the identity case avoids transforming every vertex.
        If Math.Abs(rotZDeg) > 0.01 Then transGrp.Children.Add(New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 0, 1), rotZDeg)))
        If Math.Abs(rotYDeg) > 0.01 Then transGrp.Children.Add(New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 1, 0), rotYDeg)))
        If Math.Abs(rotXDeg) > 0.01 Then transGrp.Children.Add(New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(1, 0, 0), rotXDeg)))
        Dim rotM = transGrp.Value : Dim useRot = Not rotM.IsIdentity

        Dim transformedVerts(positionCount - 1) As Point3D
        Dim dispNormals(triCount - 1) As Vector3D
        ' Unnormalised face normals are summed per welding key, so larger triangles weigh more.
        ' The initial capacity is capped at 120,000 entries.
        Dim rawNormals As New Dictionary(Of Long, Vector3D)(Math.Min(positionCount, 120000))
        Dim minX2 = Double.MaxValue, maxX2 = Double.MinValue, minY2 = Double.MaxValue, maxY2 = Double.MinValue, minZ2 = Double.MaxValue, maxZ2 = Double.MinValue

        ' Accumulate seamless continuous vertex normals using handedness-safe cross products mapped to 1D Dictionaries
        For t As Integer = 0 To triCount - 1
            Dim baseIdx = t * 3
            Dim t0 As Point3D = If(useRot, rotM.Transform(dispVerts(baseIdx)), dispVerts(baseIdx))
            Dim t1 As Point3D = If(useRot, rotM.Transform(dispVerts(baseIdx + 1)), dispVerts(baseIdx + 1))
            Dim t2 As Point3D = If(useRot, rotM.Transform(dispVerts(baseIdx + 2)), dispVerts(baseIdx + 2))

            transformedVerts(baseIdx) = t0
            transformedVerts(baseIdx + 1) = t1
            transformedVerts(baseIdx + 2) = t2

            UpdateBounds(t0.X, t0.Y, t0.Z, minX2, maxX2, minY2, maxY2, minZ2, maxZ2)
            UpdateBounds(t1.X, t1.Y, t1.Z, minX2, maxX2, minY2, maxY2, minZ2, maxZ2)
            UpdateBounds(t2.X, t2.Y, t2.Z, minX2, maxX2, minY2, maxY2, minZ2, maxZ2)

            ' The cross product follows the triangle's winding, so outward normals need
            ' consistently wound input. A degenerate face shades with +Y while adding almost
            ' nothing to the sums.
            Dim faceN = Vector3D.CrossProduct(t1 - t0, t2 - t0)
            Dim nrm = faceN
            If nrm.LengthSquared > 0.00000001 Then nrm.Normalize() Else nrm = New Vector3D(0, 1, 0)
            dispNormals(t) = nrm

            For v = 0 To 2
                Dim qKey = rawKeys(baseIdx + v)
                Dim accum As Vector3D
                If rawNormals.TryGetValue(qKey, accum) Then
                    rawNormals(qKey) = accum + faceN
                Else
                    rawNormals(qKey) = faceN
                End If
            Next
        Next

        ' Build the gold mesh with smoothed normals and matcap texture coordinates
        Dim gMesh As New MeshGeometry3D()
        ' Each triangle keeps its own three positions and TriangleIndices simply counts upward, so
        ' smooth shading comes from the shared normals, not from shared vertices.
        gMesh.Positions = New Point3DCollection(positionCount)
        gMesh.Normals = New Vector3DCollection(positionCount)
        gMesh.TextureCoordinates = New PointCollection(positionCount)
        gMesh.TriangleIndices = New Int32Collection(positionCount)

        Dim heroViewX As Double = -0.35, heroViewY As Double = -0.35
        For tIdx = 0 To triCount - 1
            Dim baseIdx = tIdx * 3
            Dim fN = dispNormals(tIdx)
            For v = 0 To 2
                Dim globalIdx = baseIdx + v
                Dim vPos = transformedVerts(globalIdx)
                Dim targetNorm = fN
                Dim smoothN As Vector3D
                ' A welded normal is used only when it agrees with the face normal (dot above
                ' 0.15), and it is then blended 95/5 with it. At sharp edges and folded-back faces
                ' the flat normal is kept, which preserves creases.
                If rawNormals.TryGetValue(rawKeys(globalIdx), smoothN) AndAlso smoothN.LengthSquared > 0.0000001 Then
                    smoothN.Normalize()
                    If Vector3D.DotProduct(smoothN, fN) > 0.15 Then
                        targetNorm = smoothN * 0.95 + fN * 0.05
                        targetNorm.Normalize()
                    End If
                End If

                gMesh.Positions.Add(vPos)
                gMesh.Normals.Add(targetNorm)
                Dim viewDotX = targetNorm.X, viewDotY = targetNorm.Y
                ' The matcap is looked up by the normal's X and Y, shifted slightly by the
                ' hero-view offset, and clamped to 0.02..0.98 to stay off the texture edge. A
                ' normal of (0, 0, 1) gives u ≈ 0.526 and v ≈ 0.474.
                Dim uCoord = 0.5 + 0.46 * (viewDotX - heroViewX * 0.16)
                Dim vCoord = 0.5 - 0.46 * (viewDotY - heroViewY * 0.16)
                If uCoord < 0.02 Then uCoord = 0.02 Else If uCoord > 0.98 Then uCoord = 0.98
                If vCoord < 0.02 Then vCoord = 0.02 Else If vCoord > 0.98 Then vCoord = 0.98
                gMesh.TextureCoordinates.Add(New System.Windows.Point(uCoord, vCoord))
                gMesh.TriangleIndices.Add(globalIdx)
            Next
        Next

        ' The matcap diffuse supplies the colour, and the two specular layers add a broad warm
        ' highlight (power 24) and a tight pale one (power 95) from the scene lights. BackMaterial
        ' reuses the same group, so faces with reversed winding still render.
        Dim jMat As New MaterialGroup()
        jMat.Children.Add(New DiffuseMaterial(GetGoldMatCapBrush()))
        jMat.Children.Add(New System.Windows.Media.Media3D.SpecularMaterial(New SolidColorBrush(Color.FromRgb(255, 215, 110)), 24))
        jMat.Children.Add(New System.Windows.Media.Media3D.SpecularMaterial(New SolidColorBrush(Color.FromRgb(255, 248, 220)), 95))

        Dim goldModelGeom = New GeometryModel3D(gMesh, jMat)
        goldModelGeom.BackMaterial = jMat
        Dim mGroup = New Model3DGroup()
        mGroup.Children.Add(goldModelGeom)

        ' Add faceted diamonds at the verified stone seats
        outDiamondCenters = New List(Of Point3D)()
        If geom.VerifiedStones IsNot Nothing AndAlso geom.VerifiedStones.Count > 0 Then
            Dim diamondMesh As New MeshGeometry3D()
            For Each seat In geom.VerifiedStones
                Dim tCenter = If(useRot, rotM.Transform(seat.Center), seat.Center)
                Dim tNormal = If(useRot, rotM.Transform(seat.Normal), seat.Normal)
                outDiamondCenters.Add(tCenter)
                AppendBrilliantDiamondMesh(diamondMesh, tCenter, tNormal, seat.Radius)
            Next

            ' All stones share one mesh and one material; the dark emissive term lifts facets that
            ' receive no light.
            Dim diaMat As New MaterialGroup()
            diaMat.Children.Add(New DiffuseMaterial(GetDiamondMatCapBrush()))
            diaMat.Children.Add(New System.Windows.Media.Media3D.SpecularMaterial(Brushes.White, 135))
            diaMat.Children.Add(New System.Windows.Media.Media3D.EmissiveMaterial(New SolidColorBrush(Color.FromRgb(42, 52, 68))))

            Dim diaModelGeom = New GeometryModel3D(diamondMesh, diaMat)
            diaModelGeom.BackMaterial = diaMat
            mGroup.Children.Add(diaModelGeom)
        End If

        ' Add a soft floor shadow plane below the model
        If includeShadowPlane Then
            ' The floor sits 1.5 units below the lowest rotated vertex and is centred on the
            ' origin, not on the model. Its half-sizes are 72% of the rotated extents, at least 32
            ' by 28. Both triangles are wound to face up, and the radial gradient fades to
            ' transparent at the edges.
            Dim floorY = minY2 - 1.5
            Dim fw = Math.Max(32.0, (maxX2 - minX2) * 0.72), fd = Math.Max(28.0, (maxZ2 - minZ2) * 0.72)
            Dim fMesh As New MeshGeometry3D()
            fMesh.Positions.Add(New Point3D(-fw, floorY, -fd)) : fMesh.Positions.Add(New Point3D(fw, floorY, -fd)) : fMesh.Positions.Add(New Point3D(fw, floorY, fd)) : fMesh.Positions.Add(New Point3D(-fw, floorY, fd))
            fMesh.TextureCoordinates.Add(New System.Windows.Point(0, 0)) : fMesh.TextureCoordinates.Add(New System.Windows.Point(1, 0)) : fMesh.TextureCoordinates.Add(New System.Windows.Point(1, 1)) : fMesh.TextureCoordinates.Add(New System.Windows.Point(0, 1))
            fMesh.TriangleIndices.Add(0) : fMesh.TriangleIndices.Add(2) : fMesh.TriangleIndices.Add(1) : fMesh.TriangleIndices.Add(0) : fMesh.TriangleIndices.Add(3) : fMesh.TriangleIndices.Add(2)
            Dim fGrad As New RadialGradientBrush() With {.Center = New System.Windows.Point(0.5, 0.5), .RadiusX = 0.5, .RadiusY = 0.5}
            fGrad.GradientStops.Add(New GradientStop(Color.FromArgb(115, 15, 23, 42), 0.0))
            fGrad.GradientStops.Add(New GradientStop(Color.FromArgb(65, 30, 41, 59), 0.45))
            fGrad.GradientStops.Add(New GradientStop(Color.FromArgb(0, 30, 41, 59), 1.0))
            fGrad.Freeze()
            Dim fMat As New DiffuseMaterial(fGrad)
            Dim fModel = New GeometryModel3D(fMesh, fMat)
            fModel.BackMaterial = fMat
            mGroup.Children.Add(fModel)
        End If

        Return mGroup
    End Function

    ' ===================== PROCESS STL BYTES =====================
    ' Parses STL bytes, computes dimensions, volume and estimated metal weights,
    ' and renders a 680x680 studio image from the cached prepared geometry.
    Public Shared Function ProcessStlBytes(bytes As Byte(), fileName As String, designCode As String, qrId As String, itemName As String, Optional stoneCountHint As Integer = 25) As StlProcessResult
        Dim res As New StlProcessResult()
        ' Unlike the model and try-on helpers, this entry point throws when the input is too short
        ' or yields no triangles.
        If bytes Is Nothing OrElse bytes.Length < 84 Then Throw New Exception("Invalid or incomplete STL file.")
        Dim positions As List(Of Point3D) = Nothing
        Dim minX As Double = 0, maxX As Double = 0, minY As Double = 0, maxY As Double = 0, minZ As Double = 0, maxZ As Double = 0, triCount As Integer = 0, totalVol As Double = 0
        ParseStlGeometry(bytes, positions, minX, maxX, minY, maxY, minZ, maxZ, triCount, totalVol)
        If positions Is Nothing OrElse positions.Count = 0 Then Throw New Exception("No 3D triangle geometry could be parsed from the STL file.")

        ' Each size is floored at 0.1 so flat pieces never report zero.
        Dim xLen = Math.Max(0.1, maxX - minX), yLen = Math.Max(0.1, maxY - minY), zLen = Math.Max(0.1, maxZ - minZ)
        ' The magnitude of the signed volume is used, so inverted winding still gives a positive
        ' number. Only an exact zero falls back to a quarter of the box volume; for example,
        ' 20×18×3 gives 270.
        Dim volumeMm3 = Math.Abs(totalVol)
        If volumeMm3 <= 0.0 Then volumeMm3 = xLen * yLen * zLen * 0.25
        res.TriangleCount = triCount
        res.SizeX = CDec(Math.Round(xLen, 2)) : res.SizeY = CDec(Math.Round(yLen, 2)) : res.SizeZ = CDec(Math.Round(zLen, 2))
        res.VolumeMm3 = CDec(Math.Round(volumeMm3, 2))
        ' Each weight is the volume times a fixed per-metal multiplier, rounded to three decimals.
        ' For example, 500 mm³ gives 7.75 for 18K, 8.85 for 22K, 5.2 for silver and 10.75 for
        ' platinum.
        res.EstWeight18k = CDec(Math.Round(volumeMm3 * 0.0155, 3))
        res.EstWeight22k = CDec(Math.Round(volumeMm3 * 0.0177, 3))
        res.EstWeightSilver = CDec(Math.Round(volumeMm3 * 0.0104, 3))
        res.EstWeightPlatinum = CDec(Math.Round(volumeMm3 * 0.0215, 3))
        ' The interpolated text formats numbers with the current culture, so the thousands
        ' separator in the triangle count follows the machine settings.
        res.StatsText = $"{res.SizeX:F1}×{res.SizeY:F1}×{res.SizeZ:F1} mm • {res.TriangleCount:N0} Triangles • Est 18K: {res.EstWeight18k:F2}g / 22K: {res.EstWeight22k:F2}g"

        ' Render the studio product image directly to memory.
        Dim imgBytes = BitmapSourceToPngByteArray(RenderRealisticProductImage(positions, minX, maxX, minY, maxY, minZ, maxZ, 18.0, 26.0, 0.0, 680, 680, False, True, stoneCountHint))
        res.RenderImageBase64 = Convert.ToBase64String(imgBytes)
        res.RenderImageSource = ByteArrayToBitmapImage(imgBytes)

        ' Keep returned models backward-compatible initialized to valid studio photograph
        res.ThumbnailAngle1Base64 = res.RenderImageBase64 : res.ThumbnailAngle1Source = res.RenderImageSource
        res.ThumbnailBase64 = res.RenderImageBase64 : res.ThumbnailSource = res.RenderImageSource
        Return res
    End Function

    Public Shared Function RenderJewelleryForTryOn(bytes As Byte(), rotXDeg As Double, rotYDeg As Double, rotZDeg As Double, width As Integer, height As Integer, Optional stoneCountHint As Integer = 25) As BitmapImage
        ' Returns Nothing on bad input instead of throwing. It renders on a transparent background
        ' without the floor shadow so the image can be laid over a photo, then round-trips it
        ' through PNG into a frozen BitmapImage.
        If bytes Is Nothing OrElse bytes.Length < 84 Then Return Nothing
        Dim positions As List(Of Point3D) = Nothing
        Dim minX As Double = 0, maxX As Double = 0, minY As Double = 0, maxY As Double = 0, minZ As Double = 0, maxZ As Double = 0, triCount As Integer = 0, totalVol As Double = 0
        ParseStlGeometry(bytes, positions, minX, maxX, minY, maxY, minZ, maxZ, triCount, totalVol)
        If positions Is Nothing OrElse positions.Count = 0 Then Return Nothing
        Return ByteArrayToBitmapImage(BitmapSourceToPngByteArray(RenderRealisticProductImage(positions, minX, maxX, minY, maxY, minZ, maxZ, rotXDeg, rotYDeg, rotZDeg, width, height, True, False, stoneCountHint)))
    End Function

    ''' <summary>
    ''' Widens running bounds to include one point. Callers seed minimums with MaxValue and maximums
    ''' with MinValue, so the first point sets both.
    ''' </summary>
    Private Shared Sub UpdateBounds(x As Double, y As Double, z As Double, ByRef minX As Double, ByRef maxX As Double, ByRef minY As Double, ByRef maxY As Double, ByRef minZ As Double, ByRef maxZ As Double)
        If x < minX Then minX = x
        If x > maxX Then maxX = x
        If y < minY Then minY = y
        If y > maxY Then maxY = y
        If z < minZ Then minZ = z
        If z > maxZ Then maxZ = z
    End Sub

    ' ===================== REALISTIC PRODUCT STUDIO RENDER =====================
    ' Renders a studio product image with a software Z-buffer rasterizer at 2x supersampling,
    ' adding a floor shadow and diamond sparkles.
    Public Shared Function RenderRealisticProductImage(positions As List(Of Point3D), minX As Double, maxX As Double, minY As Double, maxY As Double, minZ As Double, maxZ As Double, rotXDeg As Double, rotYDeg As Double, rotZDeg As Double, width As Integer, height As Integer, transparentBackground As Boolean, includeFloorShadow As Boolean, Optional stoneCountHint As Integer = 25) As RenderTargetBitmap
        ' Rotates the cached normalised vertices and builds area-weighted welded normals the same
        ' way as BuildRealisticModelGroup, then draws them itself into float buffers instead of
        ' building Model3D objects.
        Dim geom = GetOrPrepareGeometry(positions, minX, maxX, minY, maxY, minZ, maxZ, stoneCountHint)
        Dim dispVerts = geom.DispVerts
        Dim rawKeys = geom.RawVertexKeys
        Dim positionCount = dispVerts.Length
        Dim triCount = positionCount \ 3

        ' Set up rendering geometry coordinate rotation alignments
        Dim tGrp As New Transform3DGroup()
        If Math.Abs(rotZDeg) > 0.01 Then tGrp.Children.Add(New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 0, 1), rotZDeg)))
        If Math.Abs(rotYDeg) > 0.01 Then tGrp.Children.Add(New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(0, 1, 0), rotYDeg)))
        If Math.Abs(rotXDeg) > 0.01 Then tGrp.Children.Add(New RotateTransform3D(New AxisAngleRotation3D(New Vector3D(1, 0, 0), rotXDeg)))
        Dim rM = tGrp.Value : Dim useRot = Not rM.IsIdentity

        Dim tV(positionCount - 1) As Point3D
        Dim dN(triCount - 1) As Vector3D
        Dim rN As New Dictionary(Of Long, Vector3D)(Math.Min(positionCount, 120000))

        ' Accumulate seamless continuous vertex normals using handedness-safe cross products mapped to 1D Dictionaries
        For t As Integer = 0 To triCount - 1
            Dim baseIdx = t * 3
            Dim t0 As Point3D = If(useRot, rM.Transform(dispVerts(baseIdx)), dispVerts(baseIdx))
            Dim t1 As Point3D = If(useRot, rM.Transform(dispVerts(baseIdx + 1)), dispVerts(baseIdx + 1))
            Dim t2 As Point3D = If(useRot, rM.Transform(dispVerts(baseIdx + 2)), dispVerts(baseIdx + 2))

            tV(baseIdx) = t0
            tV(baseIdx + 1) = t1
            tV(baseIdx + 2) = t2

            ' Calculate raw un-normalized face normal (area-weighted shading cross product)
            Dim faceN = Vector3D.CrossProduct(t1 - t0, t2 - t0)

            ' Normalized face normal
            Dim nrm = faceN
            If nrm.LengthSquared > 0.00000001 Then nrm.Normalize() Else nrm = New Vector3D(0, 1, 0)
            dN(t) = nrm

            ' Accumulate area-weighted normals per welded vertex key
            For v = 0 To 2
                Dim qKey = rawKeys(baseIdx + v)
                Dim ar As Vector3D
                If rN.TryGetValue(qKey, ar) Then
                    rN(qKey) = ar + faceN
                Else
                    rN(qKey) = faceN
                End If
            Next
        Next

        ' Output is at least 64×64, and the working buffers are twice that size in each direction;
        ' for example, 680 becomes 1360×1360, or 1,849,600 pixels per layer.
        Dim uw = Math.Max(64, width), uh = Math.Max(64, height)
        Dim sw = uw * 2, sh = uh * 2
        Dim siz = sw * sh

        ' Initialize high resolution layers (1D flat arrays for maximum CPU cache performance)
        Dim zB(siz - 1) As Single : Dim cNX(siz - 1) As Single, cNY(siz - 1) As Single, cNZ(siz - 1) As Single
        Dim lMap(siz - 1) As Byte : Dim fMap(siz - 1) As Integer
        ' Projection is orthographic along Z, and a larger Z is nearer the viewer, so depth starts
        ' very negative and the larger value wins.
        For i = 0 To siz - 1 : zB(i) = -1000000000.0F : Next
        ' 0.0068 of the shorter side per unit gives about 9.25 pixels per unit at 1360, so the
        ' 100-unit model spans about 925 pixels. With a floor shadow, the centre moves up to 45.5%
        ' of the height to leave room below.
        Dim rsSc = Math.Min(sw, sh) * 0.0068, projX0 = sw / 2.0, projY0 = sh * If(includeFloorShadow, 0.455, 0.5)

        ' Z-buffered triangle rasterization with interpolated normals, material id and facet id
        Dim rst = Sub(v0 As Point3D, v1 As Point3D, v2 As Point3D, n0 As Vector3D, n1 As Vector3D, n2 As Vector3D, mId As Byte, fId As Integer)
                      ' Screen Y grows downward, so model Y is subtracted. The bounding box is
                      ' clamped to the buffer and triangles with near-zero screen area are
                      ' dropped. Pixels are tested at integer coordinates with a small negative
                      ' tolerance, so shared edges leave no gaps.
                      Dim x0 = projX0 + v0.X * rsSc, y0 = projY0 - v0.Y * rsSc
                      Dim x1 = projX0 + v1.X * rsSc, y1 = projY0 - v1.Y * rsSc
                      Dim x2 = projX0 + v2.X * rsSc, y2 = projY0 - v2.Y * rsSc
                      Dim minPx = Math.Max(0, CInt(Math.Floor(Math.Min(x0, Math.Min(x1, x2)))))
                      Dim maxPx = Math.Min(sw - 1, CInt(Math.Ceiling(Math.Max(x0, Math.Max(x1, x2)))))
                      Dim minPy = Math.Max(0, CInt(Math.Floor(Math.Min(y0, Math.Min(y1, y2)))))
                      Dim maxPy = Math.Min(sh - 1, CInt(Math.Ceiling(Math.Max(y0, Math.Max(y1, y2)))))
                      Dim area = (y1 - y2) * (x0 - x2) + (x2 - x1) * (y0 - y2)
                      If Math.Abs(area) < 0.000001 Then Return
                      Dim invArea = 1.0 / area
                      For ry = minPy To maxPy
                          Dim rowOff = ry * sw
                          For rx = minPx To maxPx
                              Dim w0 = ((y1 - y2) * (rx - x2) + (x2 - x1) * (ry - y2)) * invArea
                              Dim w1 = ((y2 - y0) * (rx - x2) + (x0 - x2) * (ry - y2)) * invArea
                              Dim w2 = 1.0 - w0 - w1
                              If w0 >= -0.0001 AndAlso w1 >= -0.0001 AndAlso w2 >= -0.0001 Then
                                  ' Depth and normals are interpolated with the same screen-space
                                  ' weights, and a pixel is overwritten only when the new depth is
                                  ' nearer than the stored one.
                                  Dim depthVal = CSng(w0 * v0.Z + w1 * v1.Z + w2 * v2.Z)
                                  Dim idx = rowOff + rx
                                  If depthVal > zB(idx) Then
                                      zB(idx) = depthVal
                                      Dim inX = w0 * n0.X + w1 * n1.X + w2 * n2.X
                                      Dim inY = w0 * n0.Y + w1 * n1.Y + w2 * n2.Y
                                      Dim inZ = w0 * n0.Z + w1 * n1.Z + w2 * n2.Z
                                      Dim nLen = Math.Sqrt(inX * inX + inY * inY + inZ * inZ)
                                      If nLen > 0.000001 Then
                                          inX /= nLen
                                          inY /= nLen
                                          inZ /= nLen
                                      Else
                                          inX = 0.0
                                          inY = 0.0
                                          inZ = 1.0
                                      End If
                                      ' Metal normals pointing away from the viewer are flipped,
                                      ' so back faces and inverted shells shade like front faces;
                                      ' gem normals are already forced toward +Z by the caller.
                                      If inZ < 0.0 AndAlso mId = 1 Then
                                          inX = -inX
                                          inY = -inY
                                          inZ = -inZ
                                      End If
                                      cNX(idx) = CSng(inX)
                                      cNY(idx) = CSng(inY)
                                      cNZ(idx) = CSng(inZ)
                                      lMap(idx) = mId
                                      fMap(idx) = fId
                                  End If
                              End If
                          Next
                      Next
                  End Sub

        ' Triangles are rasterised one at a time on the calling thread, since rst writes the
        ' shared buffers without locking. The triangle index becomes the metal facet id.
        For t = 0 To triCount - 1
            Dim bIdx = t * 3
            Dim vrtN = dN(t)
            Dim tN(2) As Vector3D
            For v = 0 To 2
                ' Smooth per-vertex normals follow the same crease rule as the Model3D path but
                ' with a 96/4 blend; vertices without a usable welded normal use the flat face
                ' normal.
                If rN.TryGetValue(rawKeys(bIdx + v), tN(v)) AndAlso tN(v).LengthSquared > 0.0000001 Then
                    tN(v).Normalize()
                    If Vector3D.DotProduct(tN(v), vrtN) > 0.15 Then
                        tN(v) = tN(v) * 0.96 + vrtN * 0.04
                        tN(v).Normalize()
                    Else
                        tN(v) = vrtN
                    End If
                Else
                    tN(v) = vrtN
                End If
            Next
            rst(tV(bIdx), tV(bIdx + 1), tV(bIdx + 2), tN(0), tN(1), tN(2), 1, t)
        Next

        ' Separable edge-preserving smoothing of the rasterized metal normals (horizontal, then vertical)
        Dim sMN = New Single(zB.Length - 1) {}, sNN = New Single(zB.Length - 1) {}, sRN = New Single(zB.Length - 1) {}
        ' The blur radius is sw / 150, clamped to 3..10 pixels; at 1360 wide it is 9.
        Dim sR = Math.Max(3, Math.Min(10, sw \ 150))
        Parallel.For(0, sh, Sub(py As Integer)
                                Dim rowStart = py * sw
                                For px = 0 To sw - 1
                                    Dim idx = rowStart + px
                                    If lMap(idx) = 1 Then
                                        Dim z0 = zB(idx)
                                        Dim nx0 = cNX(idx), ny0 = cNY(idx), nz0 = cNZ(idx)
                                        Dim ax = nx0 * 1.5F, ay = ny0 * 1.5F, az = nz0 * 1.5F
                                        Dim sx0 = Math.Max(0, px - sR), sx1 = Math.Min(sw - 1, px + sR)
                                        For sx = sx0 To sx1
                                            Dim sIdx = rowStart + sx
                                            If lMap(sIdx) = 1 AndAlso Math.Abs(zB(sIdx) - z0) < 3.2F Then
                                                Dim dotV = nx0 * cNX(sIdx) + ny0 * cNY(sIdx) + nz0 * cNZ(sIdx)
                                                If dotV > 0.55F Then
                                                    Dim wt = dotV - 0.55F
                                                    ax += cNX(sIdx) * wt
                                                    ay += cNY(sIdx) * wt
                                                    az += cNZ(sIdx) * wt
                                                End If
                                            End If
                                        Next
                                        Dim aLen = CSng(Math.Sqrt(ax * ax + ay * ay + az * az))
                                        If aLen > 0.0001F Then
                                            sMN(idx) = ax / aLen
                                            sNN(idx) = ay / aLen
                                            sRN(idx) = az / aLen
                                        Else
                                            sMN(idx) = nx0
                                            sNN(idx) = ny0
                                            sRN(idx) = nz0
                                        End If
                                    End If
                                Next
                            End Sub)
        ' Vertical pass over the horizontal result; a near-zero sum leaves the unsmoothed normal
        ' in place.
        Parallel.For(0, sh, Sub(py As Integer)
                                Dim sy0 = Math.Max(0, py - sR), sy1 = Math.Min(sh - 1, py + sR)
                                Dim rowStart = py * sw
                                For px = 0 To sw - 1
                                    Dim idx = rowStart + px
                                    If lMap(idx) = 1 Then
                                        Dim z0 = zB(idx)
                                        Dim nx0 = sMN(idx), ny0 = sNN(idx), nz0 = sRN(idx)
                                        Dim ax = nx0 * 1.5F, ay = ny0 * 1.5F, az = nz0 * 1.5F
                                        For sy = sy0 To sy1
                                            Dim sIdx = sy * sw + px
                                            If lMap(sIdx) = 1 AndAlso Math.Abs(zB(sIdx) - z0) < 3.2F Then
                                                Dim dotV = nx0 * sMN(sIdx) + ny0 * sNN(sIdx) + nz0 * sRN(sIdx)
                                                If dotV > 0.55F Then
                                                    Dim wt = dotV - 0.55F
                                                    ax += sMN(sIdx) * wt
                                                    ay += sNN(sIdx) * wt
                                                    az += sRN(sIdx) * wt
                                                End If
                                            End If
                                        Next
                                        Dim aLen = CSng(Math.Sqrt(ax * ax + ay * ay + az * az))
                                        If aLen > 0.0001F Then
                                            cNX(idx) = ax / aLen
                                            cNY(idx) = ay / aLen
                                            cNZ(idx) = az / aLen
                                        End If
                                    End If
                                Next
                            End Sub)

        ' Re-project verified prong stones to high-resolution coordinates
        Dim dsCnt = New List(Of System.Windows.Point)()
        ' Gems are rasterised after the blur, so their facet normals stay sharp. Gem facet ids
        ' start at 1 and rise by 36 per stone (12 segments × 3 facets).
        Dim flID = 1
        If geom.VerifiedStones IsNot Nothing AndAlso geom.VerifiedStones.Count > 0 Then
            For Each sData In geom.VerifiedStones
                Dim sPos = If(useRot, rM.Transform(sData.Center), sData.Center)
                Dim sNrm = If(useRot, rM.Transform(sData.Normal), sData.Normal)
                If sNrm.LengthSquared > 0.0001 Then sNrm.Normalize() Else sNrm = New Vector3D(0, 0, 1)
                ' A seat normal with Z below 0.2 gets Z = 0.3 and is renormalised, so every table
                ' turns toward the viewer; for example, (0, 1, 0.05) becomes (0, 1, 0.3)
                ' normalised.
                If sNrm.Z < 0.2 Then sNrm = New Vector3D(sNrm.X, sNrm.Y, 0.3) : sNrm.Normalize()
                Dim ref = If(Math.Abs(sNrm.Y) < 0.9, New Vector3D(0, 1, 0), New Vector3D(1, 0, 0))
                Dim uAxis = Vector3D.CrossProduct(sNrm, ref) : uAxis.Normalize()
                Dim vAxis = Vector3D.CrossProduct(sNrm, uAxis) : vAxis.Normalize()
                Dim rad = sData.Radius, tR = rad * 0.56, pavH = rad * 0.35
                ' The table centre is raised 35% of the radius along the normal and projected in
                ' the same way as the mesh.
                Dim tcn = sPos + sNrm * pavH, pX = projX0 + tcn.X * rsSc, pY = projY0 - tcn.Y * rsSc
                Dim pix = CInt(pX), piy = CInt(pY)
                ' A sparkle point is recorded only when the table centre falls inside the buffer
                ' and is not hidden, within 1.5 units of slack. The test runs before this gem is
                ' drawn, so the depth buffer holds only metal and earlier gems. Positions are
                ' halved to output pixels.
                If pix >= 0 AndAlso pix < sw AndAlso piy >= 0 AndAlso piy < sh AndAlso tcn.Z >= zB(piy * sw + pix) - 1.5F Then
                    dsCnt.Add(New System.Windows.Point(pX / 2.0, pY / 2.0))
                End If
                ' Rasterize the gem table and crown ring facets as gem material
                Dim topRing(11), baseRing(11) As Point3D
                ' Twelve-segment stone: a table fan plus two crown triangles per segment between
                ' the table ring (56% of the radius) and the girdle ring, all drawn as material 2.
                ' No pavilion is rasterised here, and crown normals are flipped toward +Z.
                For i = 0 To 11
                    Dim ang = 2.0 * Math.PI * i / 12.0
                    Dim radial = uAxis * Math.Cos(ang) + vAxis * Math.Sin(ang)
                    topRing(i) = tcn + radial * tR
                    baseRing(i) = sPos + radial * rad
                Next
                For i = 0 To 11
                    Dim nxt = (i + 1) Mod 12
                    rst(tcn, topRing(i), topRing(nxt), sNrm, sNrm, sNrm, 2, flID) : flID += 1
                    Dim fN = Vector3D.CrossProduct(baseRing(i) - topRing(i), topRing(nxt) - topRing(i))
                    If fN.LengthSquared > 0.000001 Then fN.Normalize() Else fN = sNrm
                    If fN.Z < 0.0 Then fN = -fN
                    rst(topRing(i), baseRing(i), topRing(nxt), fN, fN, fN, 2, flID) : flID += 1
                    Dim bN = Vector3D.CrossProduct(baseRing(i) - topRing(nxt), baseRing(nxt) - topRing(nxt))
                    If bN.LengthSquared > 0.000001 Then bN.Normalize() Else bN = sNrm
                    If bN.Z < 0.0 Then bN = -bN
                    rst(topRing(nxt), baseRing(i), baseRing(nxt), bN, bN, bN, 2, flID) : flID += 1
                Next
            Next
        End If

        ' Shade each pixel with screen-space ambient occlusion, metal highlights and gem facet colors
        Dim pySh = New Byte(sw * sh * 4 - 1) {}
        ' kO and kN are paired X and Y pixel offsets: 24 ambient-occlusion samples in three rings
        ' of eight, reaching 3, 6 and 12 pixels along the axes.
        Dim kO As Integer() = {-3, 3, 0, 0, -2, 2, -2, 2, -6, 6, 0, 0, -5, 5, -5, 5, -12, 12, 0, 0, -9, 9, -9, 9}
        Dim kN As Integer() = {0, 0, -3, 3, -2, -2, 2, 2, 0, 0, -6, 6, -5, -5, 5, 5, 0, 0, -12, 12, -9, -9, 9, 9}
        ' Fixed light directions for the metal highlights: the key light comes from up-left toward
        ' the viewer, the rim light from the right.
        Dim lDk = New Vector3D(-0.28, 0.48, 0.83) : lDk.Normalize()
        Dim lRm = New Vector3D(0.52, 0.22, 0.82) : lRm.Normalize()
        Parallel.For(0, sh, Sub(py As Integer)
                                Dim rowStart = py * sw
                                For px = 0 To sw - 1
                                    Dim idx = rowStart + px
                                    Dim mat = lMap(idx)
                                    If mat <> 0 Then
                                        Dim z0 = zB(idx)
                                        Dim nx As Double = cNX(idx)
                                        Dim ny As Double = cNY(idx)
                                        Dim nz As Double = cNZ(idx)
                                        Dim occluders = 0
                                        Dim samples = 0
                                        ' A neighbour occludes when it is 0.45 to 14 depth units
                                        ' nearer the viewer, and only neighbours that hold a
                                        ' surface count as samples. ao = 1 - min(0.72, ratio ×
                                        ' 1.05); for example, 12 occluders out of 24 samples give
                                        ' 0.475.
                                        For k = 0 To 23
                                            Dim sx = px + kO(k), sy = py + kN(k)
                                            If sx >= 0 AndAlso sx < sw AndAlso sy >= 0 AndAlso sy < sh Then
                                                Dim sIdx = sy * sw + sx
                                                If lMap(sIdx) <> 0 Then
                                                    samples += 1
                                                    Dim depthDiff = zB(sIdx) - z0
                                                    If depthDiff > 0.45F AndAlso depthDiff < 14.0F Then
                                                        occluders += 1
                                                    End If
                                                End If
                                            End If
                                        Next
                                        Dim ao = If(samples > 0, 1.0 - Math.Min(0.72, occluders / samples * 1.05), 1.0)
                                        Dim cR = 0.0, cG = 0.0, cB = 0.0
                                        ' Metal shading recreates the gold matcap from the
                                        ' smoothed normal: base gold, darkening bands capped at
                                        ' 80%, a bright band below centre, soft and sharp key
                                        ' highlights, and a rim highlight.
                                        If mat = 1 Then
                                            Dim nzPos = Math.Max(0.0, nz)
                                            Dim reflX = 2.0 * nzPos * nx
                                            Dim reflY = 2.0 * nzPos * ny
                                            Dim radialLen = Math.Sqrt(nx * nx + ny * ny)
                                            cR = 238.0
                                            cG = 188.0
                                            cB = 64.0
                                            Dim spec1 = Math.Exp(-Math.Pow((ny + 0.14 * nx + 0.06) / 0.24, 2))
                                            Dim spec2 = Math.Exp(-Math.Pow((reflY - 0.18 * reflX + 0.24) / 0.28, 2))
                                            Dim spec3 = Math.Exp(-Math.Pow((radialLen - 0.78) / 0.15, 2))
                                            Dim darkBlend = Math.Min(0.8, spec1 * 0.46 + spec2 * 0.34 + spec3 * 0.4)
                                            cR = cR * (1.0 - darkBlend) + 92.0 * darkBlend
                                            cG = cG * (1.0 - darkBlend) + 56.0 * darkBlend
                                            cB = cB * (1.0 - darkBlend) + 12.0 * darkBlend
                                            Dim band = Math.Exp(-Math.Pow((ny + 0.48) / 0.3, 2)) * (1.0 - Math.Min(1.0, Math.Abs(nx) * 0.85))
                                            cR = cR * (1.0 - band * 0.55) + 252.0 * (band * 0.55)
                                            cG = cG * (1.0 - band * 0.55) + 205.0 * (band * 0.55)
                                            cB = cB * (1.0 - band * 0.55) + 82.0 * (band * 0.55)
                                            Dim keyDot = Math.Max(0.0, nx * lDk.X + ny * lDk.Y + nz * lDk.Z)
                                            ' keyDot raised to the 16th power gives a wide glow
                                            ' and to the 85th a tight hot spot; for example,
                                            ' keyDot 0.95 gives about 0.44 and 0.013.
                                            Dim keySoft = Math.Pow(keyDot, 16)
                                            Dim keySharp = Math.Pow(keyDot, 85)
                                            cR += (255.0 - cR) * Math.Min(1.0, keySoft * 0.7 + keySharp * 0.94)
                                            cG += (249.0 - cG) * Math.Min(1.0, keySoft * 0.66 + keySharp * 0.94)
                                            cB += (218.0 - cB) * Math.Min(1.0, keySoft * 0.44 + keySharp * 0.9)
                                            Dim rimSpec = Math.Pow(Math.Max(0.0, nx * lRm.X + ny * lRm.Y + nz * lRm.Z), 28)
                                            cR += (255.0 - cR) * (rimSpec * 0.55)
                                            cG += (234.0 - cG) * (rimSpec * 0.5)
                                            cB += (150.0 - cB) * (rimSpec * 0.38)
                                            ' Occlusion scales the metal to between 28% and 100%.
                                            ' Green and blue use exponents 1.1 and 1.25, so
                                            ' occluded areas also turn warmer; for example, ao
                                            ' 0.475 gives 0.622 on red, 0.593 on green and 0.552
                                            ' on blue.
                                            Dim metalShade = 0.28 + 0.72 * ao
                                            cR *= metalShade
                                            cG *= Math.Pow(metalShade, 1.1)
                                            cB *= Math.Pow(metalShade, 1.25)
                                        Else
                                            ' Gem pixels take one of four tones from a hash of the
                                            ' facet id, so each facet is uniformly coloured.
                                            ' Facets facing the viewer (nz above 0.88) are always
                                            ' white. The id is multiplied as a Long and hashed,
                                            ' and the low ten bits give a value in 0..1.
                                            Dim facetHash = ((fMap(idx) * 2654435761L).GetHashCode() And 1023) / 1023.0
                                            Dim facing = Math.Max(0.0, nz)
                                            If facetHash > 0.54 OrElse facing > 0.88 Then
                                                cR = 255.0
                                                cG = 255.0
                                                cB = 255.0
                                            ElseIf facetHash < 0.22 Then
                                                cR = 56.0
                                                cG = 72.0
                                                cB = 100.0
                                            ElseIf facetHash > 0.38 Then
                                                cR = 200.0
                                                cG = 240.0
                                                cB = 255.0
                                            Else
                                                cR = 236.0
                                                cG = 244.0
                                                cB = 254.0
                                            End If
                                            ' Occlusion darkens gems less than metal, never below
                                            ' 62%.
                                            Dim gemShade = 0.62 + 0.38 * ao
                                            cR *= gemShade
                                            cG *= gemShade
                                            cB *= gemShade
                                        End If
                                        ' Colour is written directly as BGRA with full alpha;
                                        ' pixels with no material keep zero alpha.
                                        Dim o = idx * 4
                                        pySh(o) = CByte(Math.Max(0, Math.Min(255, CInt(cB))))
                                        pySh(o + 1) = CByte(Math.Max(0, Math.Min(255, CInt(cG))))
                                        pySh(o + 2) = CByte(Math.Max(0, Math.Min(255, CInt(cR))))
                                        pySh(o + 3) = 255
                                    End If
                                Next
                            End Sub)

        ' Average 2x2 supersampled PBGRA32 layers
        Dim fP(uw * uh * 4 - 1) As Byte : Dim bY As Integer = CInt(uh * 0.76), bX0 = uw, bX1 = 0
        For py = 0 To uh - 1
            For px = 0 To uw - 1
                Dim bR = 0.0, bG = 0.0, bB = 0.0, tA = 0.0
                For dy = 0 To 1
                    For dx = 0 To 1
                        Dim iA = ((py * 2 + dy) * sw + (px * 2 + dx)) * 4, pA = pySh(iA + 3) / 255.0
                        If pA > 0 Then
                            bB += pySh(iA) * pA : bG += pySh(iA + 1) * pA : bR += pySh(iA + 2) * pA : tA += pA
                        End If
                    Next
                Next
                If tA > 0.0 Then
                    If py > bY Then
                        bY = py
                    End If
                    If px < bX0 Then
                        bX0 = px
                    End If
                    If px > bX1 Then
                        bX1 = px
                    End If

                    Dim oA = tA / 4.0, oI = (py * uw + px) * 4
                    fP(oI) = CByte(Math.Max(0, Math.Min(255, CInt(bB / tA * oA))))
                    fP(oI + 1) = CByte(Math.Max(0, Math.Min(255, CInt(bG / tA * oA))))
                    fP(oI + 2) = CByte(Math.Max(0, Math.Min(255, CInt(bR / tA * oA))))
                    fP(oI + 3) = CByte(Math.Max(0, Math.Min(255, CInt(oA * 255.0))))
                End If
            Next
        Next

        Dim bmp = New WriteableBitmap(uw, uh, 96, 96, System.Windows.Media.PixelFormats.Pbgra32, Nothing)
        bmp.WritePixels(New System.Windows.Int32Rect(0, 0, uw, uh), fP, uw * 4, 0) : bmp.Freeze()
        ' Drawing order: optional background gradient, floor shadow layers, the model, then
        ' sparkles on top.
        Dim dv = New DrawingVisual()
        Using dc = dv.RenderOpen()
            If Not transparentBackground Then
                Dim bg = New RadialGradientBrush() With {.Center = New System.Windows.Point(0.5, 0.42), .GradientOrigin = New System.Windows.Point(0.5, 0.38), .RadiusX = 0.75, .RadiusY = 0.75}
                bg.GradientStops.Add(New GradientStop(Color.FromRgb(255, 255, 255), 0.0))
                bg.GradientStops.Add(New GradientStop(Color.FromRgb(248, 249, 252), 0.58))
                bg.GradientStops.Add(New GradientStop(Color.FromRgb(233, 237, 244), 1.0))
                bg.Freeze()
                dc.DrawRectangle(bg, Nothing, New System.Windows.Rect(0, 0, uw, uh))
            End If
            If includeFloorShadow Then
                ' The shadow anchor fs lies just below the lowest covered row, at most 89% of the
                ' height. It is centred on the covered X range, or on the middle when nothing was
                ' covered, and its half-width is at least 18% of the width.
                Dim scx = If(bX0 < bX1, (bX0 + bX1) * 0.5, uw * 0.5), fs = Math.Min(uh * 0.89, bY + uh * 0.012), sg = Math.Max(uw * 0.18, (bX1 - bX0) * 0.52)
                ' Reflection: the model image is drawn at 14% opacity, flipped and squashed to 35%
                ' height about the anchor line, followed by three flattened radial gradients that
                ' form the contact shadow.
                dc.PushOpacity(0.14) : dc.PushTransform(New ScaleTransform(1.0, -0.35, scx, fs)) : dc.DrawImage(bmp, New System.Windows.Rect(0, 0, uw, uh)) : dc.Pop() : dc.Pop()
                Dim sA As New RadialGradientBrush()
                sA.GradientStops.Add(New GradientStop(Color.FromArgb(76, 15, 23, 42), 0.0))
                sA.GradientStops.Add(New GradientStop(Color.FromArgb(36, 30, 41, 59), 0.52))
                sA.GradientStops.Add(New GradientStop(Color.FromArgb(0, 30, 41, 59), 1.0))
                sA.Freeze() : dc.DrawEllipse(sA, Nothing, New System.Windows.Point(scx, fs + uh * 0.01), sg * 1.15, uh * 0.05)
                Dim sP As New RadialGradientBrush() : sP.GradientStops.Add(New GradientStop(Color.FromArgb(46, 218, 165, 32), 0.0)) : sP.GradientStops.Add(New GradientStop(Color.FromArgb(0, 218, 165, 32), 1.0)) : sP.Freeze() : dc.DrawEllipse(sP, Nothing, New System.Windows.Point(scx, fs + uh * 0.004), sg * 0.72, uh * 0.03)
                Dim sC As New RadialGradientBrush() : sC.GradientStops.Add(New GradientStop(Color.FromArgb(156, 15, 23, 42), 0.0)) : sC.GradientStops.Add(New GradientStop(Color.FromArgb(82, 15, 23, 42), 0.42)) : sC.GradientStops.Add(New GradientStop(Color.FromArgb(0, 15, 23, 42), 1.0)) : sC.Freeze() : dc.DrawEllipse(sC, Nothing, New System.Windows.Point(scx, fs), sg * 0.58, uh * 0.022)
            End If
            dc.DrawImage(bmp, New System.Windows.Rect(0, 0, uw, uh))
            If dsCnt.Count > 0 Then
                ' Up to ten sparkles are spread evenly over the visible seats; for example, 25
                ' points give a step of 2 and use indices 0, 2, …, 18. Even-numbered sparkles are
                ' larger and include diagonal rays.
                Dim sc2 = Math.Min(10, dsCnt.Count), dsStep = Math.Max(1, dsCnt.Count \ sc2), ds2 = 0
                For di = 0 To dsCnt.Count - 1 Step dsStep
                    Dim sc As System.Windows.Point = dsCnt(di)
                    Dim ssz = If(ds2 Mod 2 = 0, uw * 0.024, uw * 0.016)
                    DrawDiamondSparkle(dc, sc, ssz, ds2 Mod 2 = 0)
                    ds2 += 1
                    If ds2 >= sc2 Then Exit For
                Next
            End If
        End Using

        ' The DrawingVisual is rendered at 96 DPI into a bitmap of the output size.
        Dim rtb = New RenderTargetBitmap(uw, uh, 96, 96, System.Windows.Media.PixelFormats.Pbgra32)
        rtb.Render(dv)
        Return rtb
    End Function

    ' ===================== PERSPECTIVE 3D-TO-2D PROJECTION =====================
    Private Shared Function Project3DTo2D(pt As Point3D, cam As PerspectiveCamera, width As Double, height As Double) As System.Windows.Point
        ' Perspective projection: builds forward, right and up axes from the camera. Points within
        ' one unit in front of the camera, or behind it, return (-100, -100). Otherwise depth is
        ' divided out, the field of view is applied horizontally with the vertical scaled by the
        ' aspect ratio, and -1..1 is mapped to pixels with Y pointing down.
        Dim f = cam.LookDirection : f.Normalize()
        Dim ri = Vector3D.CrossProduct(f, cam.UpDirection) : ri.Normalize()
        Dim u = Vector3D.CrossProduct(ri, f) : u.Normalize()
        Dim tSV = pt - cam.Position, cz = Vector3D.DotProduct(tSV, f)
        If cz <= 1.0 Then Return New System.Windows.Point(-100.0, -100.0)
        Dim cx = Vector3D.DotProduct(tSV, ri), cy = Vector3D.DotProduct(tSV, u)
        Dim fT = Math.Tan(cam.FieldOfView * Math.PI / 180.0 / 2.0), aR = width / Math.Max(1.0, height)
        Dim nX = cx / (cz * fT), nY = cy * aR / (cz * fT)
        Return New System.Windows.Point((nX + 1.0) * 0.5 * width, (1.0 - nY) * 0.5 * height)
    End Function

    ' ===================== DIAMOND SPARKLE DRAWERS =====================
    Public Shared Sub DrawDiamondSparkle(dc As DrawingContext, center As System.Windows.Point, radius As Double, includeDiagonalRays As Boolean)
        ' Sparkles with a radius below 3 are skipped. Otherwise it draws a soft glow at 52% of the
        ' radius, full-length horizontal and vertical rays, optional diagonal rays at 62% length,
        ' and a white core of at least 1.5 pixels.
        If radius < 3.0 Then Return
        Dim bB = New RadialGradientBrush()
        bB.GradientStops.Add(New GradientStop(Color.FromArgb(235, 255, 255, 255), 0.0))
        bB.GradientStops.Add(New GradientStop(Color.FromArgb(120, 210, 240, 255), 0.35))
        bB.GradientStops.Add(New GradientStop(Color.FromArgb(0, 180, 225, 255), 1.0))
        bB.Freeze() : dc.DrawEllipse(bB, Nothing, center, radius * 0.52, radius * 0.52)
        DrawStarRay(dc, center, radius, 0.0, radius * 0.085)
        DrawStarRay(dc, center, radius, Math.PI / 2.0, radius * 0.085)
        If includeDiagonalRays Then
            DrawStarRay(dc, center, radius * 0.62, Math.PI / 4.0, radius * 0.06)
            DrawStarRay(dc, center, radius * 0.62, Math.PI * 3.0 / 4.0, radius * 0.06)
        End If
        dc.DrawEllipse(Brushes.White, Nothing, center, Math.Max(1.5, radius * 0.11), Math.Max(1.5, radius * 0.11))
    End Sub

    Private Shared Sub DrawStarRay(dc As DrawingContext, center As System.Windows.Point, halfLen As Double, angleRad As Double, halfThick As Double)
        ' Each ray is a thin rhombus, with tips at ±halfLen along the angle and shoulders at
        ' ±halfThick across it, filled with a radial gradient that fades toward its outer edge.
        Dim c = Math.Cos(angleRad), s = Math.Sin(angleRad), pdx = -s, pdy = c
        Dim t1 = New System.Windows.Point(center.X + c * halfLen, center.Y + s * halfLen), t2 = New System.Windows.Point(center.X - c * halfLen, center.Y - s * halfLen)
        Dim oy1 = New System.Windows.Point(center.X + pdx * halfThick, center.Y + pdy * halfThick), oy2 = New System.Windows.Point(center.X - pdx * halfThick, center.Y - pdy * halfThick)
        Dim sg = New StreamGeometry()
        Using sgc = sg.Open()
            sgc.BeginFigure(t1, True, True) : sgc.LineTo(oy1, False, False) : sgc.LineTo(t2, False, False) : sgc.LineTo(oy2, False, False)
        End Using
        sg.Freeze()
        Dim bR As New RadialGradientBrush()
        bR.GradientStops.Add(New GradientStop(Color.FromArgb(245, 255, 255, 255), 0.0))
        bR.GradientStops.Add(New GradientStop(Color.FromArgb(150, 235, 248, 255), 0.45))
        bR.GradientStops.Add(New GradientStop(Color.FromArgb(0, 255, 255, 255), 1.0))
        bR.Freeze() : dc.DrawGeometry(bR, Nothing, sg)
    End Sub

    ' ===================== CAD TECHNICAL BLUEPRINT GENERATOR =====================
    Private Shared Function RenderTechnicalBlueprint(rendered3d As BitmapSource, data As StlProcessResult, fileName As String, designCode As String, qrId As String, itemName As String, width As Integer, height As Integer) As RenderTargetBitmap
        ' Composes a fixed-layout specification sheet: dark background with a 30-pixel grid, a
        ' header with identifiers and the current time, the supplied render in a 480-pixel square
        ' on the left, and cards for dimensions, weights and notes. Positions are absolute, so the
        ' layout needs a canvas wider than about 560 and taller than about 715 pixels.
        Dim dv = New DrawingVisual()
        Using dc = dv.RenderOpen()
            Dim bgB = New SolidColorBrush(Color.FromRgb(15, 23, 42))
            dc.DrawRectangle(bgB, Nothing, New System.Windows.Rect(0, 0, width, height))
            Dim gPn = New Pen(New SolidColorBrush(Color.FromArgb(35, 148, 163, 184)), 1.0) : gPn.Freeze()
            For x = 20 To width - 20 Step 30 : dc.DrawLine(gPn, New System.Windows.Point(x, 20), New System.Windows.Point(x, height - 20)) : Next
            For y = 20 To height - 20 Step 30 : dc.DrawLine(gPn, New System.Windows.Point(20, y), New System.Windows.Point(width - 20, y)) : Next
            Dim bdP = New Pen(New SolidColorBrush(Color.FromRgb(56, 189, 248)), 1.5) : bdP.Freeze()
            dc.DrawRectangle(Nothing, bdP, New System.Windows.Rect(15, 15, width - 30, height - 30))
            Dim hR = New System.Windows.Rect(20, 20, width - 40, 60) : dc.DrawRectangle(New SolidColorBrush(Color.FromRgb(30, 41, 59)), Nothing, hR) : dc.DrawRectangle(Nothing, bdP, hR)
            Dim bF = New Typeface(New FontFamily("Segoe UI"), FontStyles.Normal, FontWeights.Bold, FontStretches.Normal)
            Dim mF = New Typeface(New FontFamily("Segoe UI"), FontStyles.Normal, FontWeights.Normal, FontStretches.Normal)
            Dim mnF = New Typeface(New FontFamily("Consolas"), FontStyles.Normal, FontWeights.SemiBold, FontStretches.Normal)
            dc.DrawText(New FormattedText("JEWELLERY CAD / CAM SPECIFICATION BLUEPRINT", Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, bF, 16, New SolidColorBrush(Color.FromRgb(248, 250, 252)), 96), New System.Windows.Point(35, 30))
            dc.DrawText(New FormattedText($"Design: {designCode}  •  QrID: {qrId}  •  Item: {itemName}  •  CAD File: {fileName}", Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, mF, 11, New SolidColorBrush(Color.FromRgb(148, 163, 184)), 96), New System.Windows.Point(35, 54))
            dc.DrawText(New FormattedText($"Generated: {DateTime.Now:yyyy-MM-dd HH:mm}", Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, mnF, 11, New SolidColorBrush(Color.FromRgb(56, 189, 248)), 96), New System.Windows.Point(width - 260, 42))
            Dim rR = New System.Windows.Rect(30, 95, 480, 480) : dc.DrawRectangle(Brushes.White, Nothing, rR) : dc.DrawImage(rendered3d, rR) : dc.DrawRectangle(Nothing, bdP, rR)
            dc.DrawText(New FormattedText("REALISTIC STUDIO RENDER (GOLD REFLECTIONS, DIAMONDS & SHADOWS)", Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, mnF, 10.5, New SolidColorBrush(Color.FromRgb(56, 189, 248)), 96), New System.Windows.Point(52, 582))
            Dim mX As Double = 530, cW = width - mX - 30
            Dim dRct1 = New System.Windows.Rect(mX, 95, cW, 180) : DrawCadCard(dc, dRct1, "1. OVERALL BOUNDING DIMENSIONS (mm)", bdP)
            DrawDataRow(dc, mX + 20, 135, "Overall Length (X):", $"{data.SizeX:F2} mm", mnF, Color.FromRgb(248, 250, 252))
            DrawDataRow(dc, mX + 20, 162, "Overall Width (Y):", $"{data.SizeY:F2} mm", mnF, Color.FromRgb(248, 250, 252))
            DrawDataRow(dc, mX + 20, 189, "Overall Height (Z):", $"{data.SizeZ:F2} mm", mnF, Color.FromRgb(248, 250, 252))
            ' Diagonal span is the box diagonal computed from the rounded sizes; for example, 3, 4
            ' and 12 give 13.
            Dim dg = Math.Sqrt(Convert.ToDouble(data.SizeX * data.SizeX + data.SizeY * data.SizeY + data.SizeZ * data.SizeZ))
            DrawDataRow(dc, mX + 20, 216, "Diagonal Span:", $"{dg:F2} mm", mnF, Color.FromRgb(56, 189, 248)) : DrawDataRow(dc, mX + 20, 243, "Surface Facets:", $"{data.TriangleCount:N0} Triangles", mnF, Color.FromRgb(148, 163, 184))
            Dim dRct2 = New System.Windows.Rect(mX, 290, cW, 215) : DrawCadCard(dc, dRct2, "2. ESTIMATED METAL CASTING WEIGHTS", bdP)
            DrawDataRow(dc, mX + 20, 330, "Calculated 3D Volume:", $"{data.VolumeMm3:F2} mm³", mnF, Color.FromRgb(56, 189, 248)) : DrawDataRow(dc, mX + 20, 360, "Gold 18K (750):", $"{data.EstWeight18k:F3} grams", mnF, Color.FromRgb(250, 204, 21)) : DrawDataRow(dc, mX + 20, 390, "Gold 22K (916):", $"{data.EstWeight22k:F3} grams", mnF, Color.FromRgb(234, 179, 8)) : DrawDataRow(dc, mX + 20, 420, "Silver 925:", $"{data.EstWeightSilver:F3} grams", mnF, Color.FromRgb(226, 232, 240)) : DrawDataRow(dc, mX + 20, 450, "Platinum 950:", $"{data.EstWeightPlatinum:F3} grams", mnF, Color.FromRgb(192, 132, 252)) : DrawDataRow(dc, mX + 20, 477, "Shrinkage Factor:", "+1.5% Standard Allowance", mnF, Color.FromRgb(148, 163, 184))
            Dim cRct = New System.Windows.Rect(30, 615, width - 60, 100) : DrawCadCard(dc, cRct, "3. CAM PRODUCTION & RAPID PROTOTYPING NOTES", bdP)
            Dim cNt = $"• Ready for Wax 3D Printing (SLA / DLP / EnvisionTEC) with 25-35 micron layer height.{Environment.NewLine}" & $"• Spruing Recommendation: Place main sprue along heaviest junction (Net Vol: {data.VolumeMm3:F1} mm³).{Environment.NewLine}" & "• Realistic Gold & Diamond Studio Render embedded from verified master CAD STL."
            dc.DrawText(New FormattedText(cNt, Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, mF, 11.5, New SolidColorBrush(Color.FromRgb(203, 213, 225)), 96), New System.Windows.Point(45, 645))
        End Using
        Dim rtb = New RenderTargetBitmap(width, height, 96, 96, System.Windows.Media.PixelFormats.Pbgra32)
        rtb.Render(dv) : Return rtb
    End Function

    Private Shared Sub DrawCadCard(dc As DrawingContext, rect As System.Windows.Rect, title As String, borderPen As Pen)
        ' Draws a filled card with a grey outline and a 26-pixel title strip holding the title in
        ' bold.
        dc.DrawRectangle(New SolidColorBrush(Color.FromRgb(30, 41, 59)), Nothing, rect)
        Dim bdrPn = New Pen(New SolidColorBrush(Color.FromRgb(71, 85, 105)), 1.0) : dc.DrawRectangle(Nothing, bdrPn, rect)
        Dim tHd = New System.Windows.Rect(rect.X, rect.Y, rect.Width, 26) : dc.DrawRectangle(New SolidColorBrush(Color.FromRgb(51, 65, 85)), Nothing, tHd)
        Dim bT = New Typeface(New FontFamily("Segoe UI"), FontStyles.Normal, FontWeights.Bold, FontStretches.Normal)
        dc.DrawText(New FormattedText(title, Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, bT, 10.5, New SolidColorBrush(Color.FromRgb(56, 189, 248)), 96), New System.Windows.Point(rect.X + 12, rect.Y + 6))
    End Sub

    Private Shared Sub DrawDataRow(dc As DrawingContext, x As Double, y As Double, label As String, val As String, monoFont As Typeface, valColor As Color)
        ' The label is drawn in grey at 11 points, and the value 220 pixels to its right at 12
        ' points in the given colour, both in the passed font.
        dc.DrawText(New FormattedText(label, Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, monoFont, 11, New SolidColorBrush(Color.FromRgb(148, 163, 184)), 96), New System.Windows.Point(x, y))
        dc.DrawText(New FormattedText(val, Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, monoFont, 12, New SolidColorBrush(valColor), 96), New System.Windows.Point(x + 220, y))
    End Sub

    ' ===================== THUMBNAIL CONVERTERS =====================
    Public Shared Function BitmapSourceToPngByteArray(bmp As BitmapSource) As Byte()
        ' Encodes the bitmap as a single-frame PNG in memory and returns the bytes.
        Using ms = New MemoryStream()
            Dim enc = New System.Windows.Media.Imaging.PngBitmapEncoder()
            enc.Frames.Add(BitmapFrame.Create(bmp)) : enc.Save(ms) : Return ms.ToArray()
        End Using
    End Function

    Public Shared Function ByteArrayToBitmapImage(bytes As Byte()) As BitmapImage
        Dim bIMG = New BitmapImage()
        ' OnLoad decodes the whole stream during EndInit, so the image no longer depends on the
        ' stream, and freezing lets other threads use it.
        bIMG.BeginInit() : bIMG.CacheOption = BitmapCacheOption.OnLoad : bIMG.StreamSource = New MemoryStream(bytes) : bIMG.EndInit() : bIMG.Freeze() : Return bIMG
    End Function
    ' ===================== VIRTUAL DIGITAL JEWELLERY TRY-ON PRESENTATION DESIGN =====================
    ' Loads the model photo for a wearing position; the composite below places the jewellery render on it
    ' with position, rotation, scale, glow and contact shadow.
    Public Shared Function LoadGeneratedTryOnModelPhoto(wearingPosition As String) As BitmapImage
        ' Matching is by substring on the upper-cased text, checked in the order NECK, wrist
        ' terms, EAR; the first keyword found decides. An empty or Nothing position selects the
        ' finger photo.
        Dim imgFile = "tryon_finger.jpg"
        Dim checkPos = If(wearingPosition, "").ToUpperInvariant()
        If checkPos.Contains("NECK") Then
            imgFile = "tryon_neck.jpg"
        ElseIf checkPos.Contains("BANGLE") OrElse checkPos.Contains("WRIST") OrElse checkPos.Contains("BRACELET") Then
            imgFile = "tryon_wrist.jpg"
        ElseIf checkPos.Contains("EAR") Then
            imgFile = "tryon_ear.jpg"
        Else
            imgFile = "tryon_finger.jpg" ' Rings, Full Hand, Finger
        End If

        Dim possiblePaths = New List(Of String)()
        ' Search order: Assets/TryOnModels under the application base directory, then the same
        ' folder under up to five parent directories, then one fixed absolute folder. The first
        ' existing file that loads wins, and a failed read moves on to the next folder.
        Dim rootDir = AppDomain.CurrentDomain.BaseDirectory
        possiblePaths.Add(Path.Combine(rootDir, "Assets", "TryOnModels"))
        Dim currDir = New DirectoryInfo(rootDir)
        For i = 1 To 5
            If currDir.Parent IsNot Nothing Then
                currDir = currDir.Parent
                possiblePaths.Add(Path.Combine(currDir.FullName, "Assets", "TryOnModels"))
            End If
        Next
        possiblePaths.Add("g:\LIVE\05-MELBEFEN\ProjectERP\Assets\TryOnModels")

        For Each folder In possiblePaths
            Dim fullPath = Path.Combine(folder, imgFile)
            If System.IO.File.Exists(fullPath) Then
                Try
                    Return ByteArrayToBitmapImage(System.IO.File.ReadAllBytes(fullPath))
                Catch
                End Try
            End If
        Next

        ' Plain gradient background fallback if disk assets are missing
        Dim bmp = New RenderTargetBitmap(800, 800, 96, 96, System.Windows.Media.PixelFormats.Pbgra32)
        Dim dv = New DrawingVisual()
        Using dc = dv.RenderOpen()
            Dim bg = New RadialGradientBrush(Color.FromRgb(236, 220, 202), Color.FromRgb(186, 158, 132))
            dc.DrawRectangle(bg, Nothing, New System.Windows.Rect(0, 0, 800, 800))
        End Using
        bmp.Render(dv)
        Return ByteArrayToBitmapImage(BitmapSourceToPngByteArray(bmp))
    End Function

    Public Shared Function RenderVirtualTryOnComposite(modelPhoto As BitmapSource, jewelleryRender As BitmapSource, wearingPosition As String, posXPercent As Double, posYPercent As Double, scalePercent As Double, rotZDeg As Double, contactShadowIntensity As Double, designCode As String, dimensionsText As String) As (Image As BitmapImage, Base64 As String)
        ' Draws onto an 860×860 canvas: the photo or a gradient first, then a glow, contact
        ' shadow, the render and three sparkles inside one rotation about the jewellery centre,
        ' then an optional caption strip. The result is returned both as a frozen image and as
        ' Base64 of the same PNG.
        Dim dv = New DrawingVisual()
        Using dc = dv.RenderOpen()
            ' Draw the model photo or a gradient fallback scene
            If modelPhoto IsNot Nothing Then
                ' The photo is stretched to fill the square regardless of its aspect ratio.
                dc.DrawImage(modelPhoto, New System.Windows.Rect(0, 0, 860, 860))
            Else
                ' Skin-tone gradient fallback
                Dim bg = New RadialGradientBrush(Color.FromRgb(242, 230, 216), Color.FromRgb(198, 174, 150))
                dc.DrawRectangle(bg, Nothing, New System.Windows.Rect(0, 0, 860, 860))
            End If

            If jewelleryRender IsNot Nothing Then
                ' Convert model percentage metrics into actual spatial workspace coordinates
                Dim cX = (posXPercent / 100.0) * 860.0
                Dim cY = (posYPercent / 100.0) * 860.0
                Dim baseW = 860.0 * (scalePercent / 100.0)
                Dim jW = Math.Max(36.0, baseW), jH = Math.Max(36.0, baseW)

                ' Intensity arrives on a 0..100 scale and is clamped to a 0..1 factor that scales
                ' every alpha below.
                Dim ctI = Math.Max(0.0, Math.Min(1.0, contactShadowIntensity / 100.0))

                ' The rotation about the jewellery centre is pushed once and popped at the end, so
                ' the glow, shadow, render and sparkles all turn together.
                dc.PushTransform(New RotateTransform(rotZDeg, cX, cY))

                ' --- Layer 1: Multi-Layer Radial Atmospheric Scatter "Volumetric Glow" behind jewelry ---
                If ctI > 0.05 Then
                    Dim gGlow = New RadialGradientBrush()
                    ' Outer golden warm highlight glow halo (extreme diffuse reach)
                    gGlow.GradientStops.Add(New GradientStop(Color.FromArgb(CByte(Math.Min(110, 68 * ctI)), 235, 182, 62), 0.0))
                    gGlow.GradientStops.Add(New GradientStop(Color.FromArgb(CByte(Math.Min(55, 32 * ctI)), 218, 158, 42), 0.55))
                    gGlow.GradientStops.Add(New GradientStop(Color.FromArgb(0, 218, 158, 42), 1.0))
                    gGlow.Freeze()
                    dc.DrawEllipse(gGlow, Nothing, New System.Windows.Point(cX, cY + jH * 0.04), jW * 0.46, jH * 0.42)
                End If

                ' --- Layer 2: Tighter triple-layer Soft Realistic Contact Shadow (Blur Model) ---
                If ctI > 0.02 Then
                    ' High Contrast deep shadow colors: radial dark wrap blending into warm gold soft margins
                    Dim shaCoreF As Byte = CByte(Math.Min(210, 155 * ctI))
                    Dim shaEdgeF As Byte = CByte(Math.Min(120, 82 * ctI))

                    Dim gSh = New RadialGradientBrush()
                    gSh.GradientStops.Add(New GradientStop(Color.FromArgb(shaCoreF, 38, 20, 10), 0.0))
                    gSh.GradientStops.Add(New GradientStop(Color.FromArgb(shaEdgeF, 52, 28, 14), 0.48))
                    gSh.GradientStops.Add(New GradientStop(Color.FromArgb(0, 52, 28, 14), 1.0))
                    gSh.Freeze()
                    dc.DrawEllipse(gSh, Nothing, New System.Windows.Point(cX + jW * 0.025, cY + jH * 0.055), jW * 0.36, jH * 0.28)
                End If

                Dim rectJ = New System.Windows.Rect(cX - jW * 0.5, cY - jH * 0.5, jW, jH)

                Dim chkPos = If(wearingPosition, "").ToUpperInvariant()
                ' For worn-around items with intensity above 0.25, an opacity mask fades the lower
                ' 28% of the render toward an alpha between 95 and 255; for example, intensity 1
                ' gives 255 - 139 = 116.
                If ctI > 0.25 AndAlso (chkPos.Contains("RING") OrElse chkPos.Contains("FINGER") OrElse chkPos.Contains("BANGLE") OrElse chkPos.Contains("WRIST")) Then
                    Dim gMask = New LinearGradientBrush() With {
                        .StartPoint = New System.Windows.Point(0.5, 0.0),
                        .EndPoint = New System.Windows.Point(0.5, 1.0)
                    }
                    gMask.GradientStops.Add(New GradientStop(Color.FromArgb(255, 255, 255, 255), 0.0))
                    gMask.GradientStops.Add(New GradientStop(Color.FromArgb(255, 255, 255, 255), 0.72))

                    Dim edgeCut As Byte = CByte(Math.Max(95, 255 - CInt((ctI - 0.25) * 185)))
                    gMask.GradientStops.Add(New GradientStop(Color.FromArgb(edgeCut, 255, 255, 255), 1.0))
                    gMask.Freeze()

                    dc.PushOpacityMask(gMask)
                    dc.DrawImage(jewelleryRender, rectJ)
                    dc.Pop()
                Else
                    dc.DrawImage(jewelleryRender, rectJ)
                End If

                ' Diamond sparkles
                Dim sSiz = Math.Max(8.0, jW * 0.095)
                DrawDiamondSparkle(dc, New System.Windows.Point(cX - jW * 0.06, cY - jH * 0.18), sSiz, True)
                DrawDiamondSparkle(dc, New System.Windows.Point(cX + jW * 0.09, cY - jH * 0.14), sSiz * 0.72, False)
                DrawDiamondSparkle(dc, New System.Windows.Point(cX + jW * 0.01, cY - jH * 0.23), sSiz * 0.65, False)

                dc.Pop()
            End If

            ' Render clean product tracking dimension readings template at bottom
            If Not String.IsNullOrWhiteSpace(designCode) OrElse Not String.IsNullOrWhiteSpace(dimensionsText) Then
                Dim lR = New System.Windows.Rect(18, 814, 430, 30)
                dc.DrawRoundedRectangle(New SolidColorBrush(Color.FromArgb(165, 15, 23, 42)), New Pen(New SolidColorBrush(Color.FromArgb(90, 250, 204, 21)), 1), lR, 6, 6)
                Dim lbFont = New Typeface(New FontFamily("Segoe UI"), FontStyles.Normal, FontWeights.SemiBold, FontStretches.Normal)
                Dim statusLabel = $"VIRTUAL TRY-ON • {wearingPosition} • {designCode}"
                If Not String.IsNullOrWhiteSpace(dimensionsText) Then statusLabel &= $" ({dimensionsText})"
                dc.DrawText(New FormattedText(statusLabel, Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, lbFont, 11, New SolidColorBrush(Color.FromRgb(248, 250, 252)), 96), New System.Windows.Point(30, 822))
            End If
        End Using

        ' The canvas is rendered at 96 DPI and encoded to PNG once, and that single byte array
        ' yields both returned forms.
        Dim imgRTB = New RenderTargetBitmap(860, 860, 96, 96, System.Windows.Media.PixelFormats.Pbgra32)
        imgRTB.Render(dv)
        Dim bytes = BitmapSourceToPngByteArray(imgRTB)
        Return (ByteArrayToBitmapImage(bytes), Convert.ToBase64String(bytes))
    End Function

End Class
