' Draws a bitmap warped onto a four-corner quad, over an optional fixed-size background, with an
' optional dashed outline. Render stores the corners, solves a projective mapping from the unit
' square to the quad and asks for a redraw. OnRender cuts the image into a Div by Div grid, maps
' each grid corner through that mapping, and draws every cell as two affinely transformed, clipped
' copies of the image. Nothing warped appears until Render has been given corners.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class HomographyView
    Inherits FrameworkElement

    Public Property BackgroundSource As BitmapSource
    Public Property ForegroundSource As BitmapSource
    Public Property ShowGuide As Boolean = True

    ''' <summary>
    ''' Corners are image top-left, top-right, bottom-left, bottom-right; indices 0 to 3 are read,
    ''' so at least four points are needed.
    ''' </summary>
    Private _pts As Point()
    ''' <summary>
    ''' Row-major 3x3 projective matrix from unit-square (u,v) to view coordinates.
    ''' </summary>
    Private _h(8) As Double
    ''' <summary>
    ''' Cells per side; each frame draws 2*Div*Div triangles, 288 at 12.
    ''' </summary>
    Private Const Div As Integer = 12

    Public Property IsExporting As Boolean = False

    Public Sub Render(pts As Point())
        _pts = pts
        CalcH()
        Invalidate()
    End Sub

    Public Sub Invalidate()
        If _pts IsNot Nothing Then
            UpdateMask()
        End If
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Closed-form square-to-quad solve: g and h are perspective terms, zero for a parallelogram.
    ''' Example: corners (0,0),(100,0),(0,50),(100,50) give sx=sy=0, so _h is 100,0,0,0,50,0,0,0,1
    ''' and GetP(0.5,0.5) returns (50,25).
    ''' </summary>
    Private Sub CalcH()
        Dim x0 = _pts(0).X, y0 = _pts(0).Y
        Dim x1 = _pts(1).X, y1 = _pts(1).Y
        Dim x2 = _pts(2).X, y2 = _pts(2).Y
        Dim x3 = _pts(3).X, y3 = _pts(3).Y
        Dim dx1 = x1 - x3, dx2 = x2 - x3
        Dim dy1 = y1 - y3, dy2 = y2 - y3
        Dim sx = x0 - x1 + x3 - x2, sy = y0 - y1 + y3 - y2
        Dim d = dx1 * dy2 - dx2 * dy1
        ' Near-parallel edges from corner 3 have no unique solution; _h then keeps its previous
        ' values.
        If Math.Abs(d) < 0.0001 Then Return
        Dim g = (sx * dy2 - dx2 * sy) / d, h = (dx1 * sy - sx * dy1) / d
        _h(0) = x1 - x0 + g * x1 : _h(1) = x2 - x0 + h * x2 : _h(2) = x0
        _h(3) = y1 - y0 + g * y1 : _h(4) = y2 - y0 + h * y2 : _h(5) = y0
        _h(6) = g : _h(7) = h : _h(8) = 1.0
    End Sub

    Private Sub UpdateMask()
        Dim geo = New StreamGeometry()
        Using ctx = geo.Open()
            ctx.BeginFigure(_pts(0), True, True)
            ctx.LineTo(_pts(1), True, False)
            ctx.LineTo(_pts(3), True, False)
            ctx.LineTo(_pts(2), True, False)
        End Using
        geo.Freeze()
    End Sub

    Protected Overrides Sub OnRender(dc As DrawingContext)
        ' 1. 背景
        If BackgroundSource IsNot Nothing AndAlso Not IsExporting Then
            ' While exporting, only the warped image and guide are drawn.
            dc.DrawImage(BackgroundSource, New Rect(0, 0, 1920, 1080))
        End If

        ' 2. 前景
        If ForegroundSource IsNot Nothing AndAlso _pts IsNot Nothing Then
            Dim geo = New StreamGeometry()
            Using ctx = geo.Open()
                ' Visiting 0,1,3,2 walks the perimeter, since 3 is diagonal from 0.
                ctx.BeginFigure(_pts(0), True, True)
                ctx.LineTo(_pts(1), True, False)
                ctx.LineTo(_pts(3), True, False)
                ctx.LineTo(_pts(2), True, False)
            End Using
            geo.Freeze()

            Dim maskBrush = New DrawingBrush(New GeometryDrawing(Brushes.Black, Nothing, geo))
            dc.PushOpacityMask(maskBrush)

            ' Turns off edge antialiasing so adjacent triangle clips don't blend along shared
            ' edges.
            RenderOptions.SetEdgeMode(Me, EdgeMode.Aliased)

            Dim PW = ForegroundSource.PixelWidth
            Dim PH = ForegroundSource.PixelHeight
            Dim Inv = 1.0 / Div

            For y = 0 To Div - 1
                For x = 0 To Div - 1
                    Dim u0 = x * Inv, v0 = y * Inv
                    Dim u1 = (x + 1) * Inv, v1 = (y + 1) * Inv
                    Dim p00 = GetP(u0, v0), p10 = GetP(u1, v0)
                    Dim p01 = GetP(u0, v1), p11 = GetP(u1, v1)

                    ' Cells split along the top-right to bottom-left diagonal; sources are image
                    ' pixels, targets come from GetP. For a 1200x1200 image the first source
                    ' triangle is (0,0),(100,0),(0,100).
                    DrawTri(dc, New Point(u0 * PW, v0 * PH), New Point(u1 * PW, v0 * PH), New Point(u0 * PW, v1 * PH), p00, p10, p01)
                    DrawTri(dc, New Point(u1 * PW, v0 * PH), New Point(u1 * PW, v1 * PH), New Point(u0 * PW, v1 * PH), p10, p11, p01)
                Next
            Next

            dc.Pop()
        End If

        If ShowGuide AndAlso _pts IsNot Nothing Then
            Dim guidePen = New Pen(Brushes.Cyan, 2)
            guidePen.DashStyle = DashStyles.Dash
            Dim guideGeo = New StreamGeometry()
            Using ctx = guideGeo.Open()
                ctx.BeginFigure(_pts(0), True, True)
                ctx.LineTo(_pts(1), True, False)
                ctx.LineTo(_pts(3), True, False)
                ctx.LineTo(_pts(2), True, False)
            End Using
            guideGeo.Freeze()
            dc.DrawGeometry(Nothing, guidePen, guideGeo)
        End If
    End Sub

    ''' <summary>
    ''' The divide by w applies perspective; (0,0),(1,0),(0,1),(1,1) return corners 0 to 3 exactly.
    ''' </summary>
    Private Function GetP(u As Double, v As Double) As Point
        Dim w = _h(6) * u + _h(7) * v + _h(8)
        Return New Point((_h(0) * u + _h(1) * v + _h(2)) / w, (_h(3) * u + _h(4) * v + _h(5)) / w)
    End Function

    ''' <summary>
    ''' Cramer's rule on edge vectors from s1 gives the affine map onto t1,t2,t3: a and c form
    ''' output x, b and dd output y, matching WPF's M11,M12,M21,M22 order.
    ''' </summary>
    Private Sub DrawTri(dc As DrawingContext, s1 As Point, s2 As Point, s3 As Point, t1 As Point, t2 As Point, t3 As Point)
        Dim d = (s2.X - s1.X) * (s3.Y - s1.Y) - (s3.X - s1.X) * (s2.Y - s1.Y)
        ' Zero-area sources, such as from a zero-width image, are skipped.
        If Math.Abs(d) < 0.0001 Then Return
        Dim a = ((t2.X - t1.X) * (s3.Y - s1.Y) - (t3.X - t1.X) * (s2.Y - s1.Y)) / d
        Dim b = ((t2.Y - t1.Y) * (s3.Y - s1.Y) - (t3.Y - t1.Y) * (s2.Y - s1.Y)) / d
        Dim c = ((t3.X - t1.X) * (s2.X - s1.X) - (t2.X - t1.X) * (s3.X - s1.X)) / d
        Dim dd = ((t3.Y - t1.Y) * (s2.X - s1.X) - (t2.Y - t1.Y) * (s3.X - s1.X)) / d
        Dim tx = t1.X - (s1.X * a + s1.Y * c), ty = t1.Y - (s1.X * b + s1.Y * dd)
        dc.PushTransform(New MatrixTransform(New Matrix(a, b, c, dd, tx, ty)))

        Dim geo = New StreamGeometry()
        Using ctx = geo.Open()
            ctx.BeginFigure(s1, True, True)
            ctx.LineTo(s2, True, False)
            ctx.LineTo(s3, True, False)
        End Using
        geo.Freeze()
        ' Pushed after the transform, so the clip is in image pixels and lands on the target
        ' triangle.
        dc.PushClip(geo)

        ' The whole image is drawn; the clip keeps only this triangle.
        dc.DrawImage(ForegroundSource, New Rect(0, 0, ForegroundSource.PixelWidth, ForegroundSource.PixelHeight))
        dc.Pop()
        dc.Pop()
    End Sub
End Class

''' <summary>
''' Plain holder of three public coordinates.
''' </summary>
Public Class Point3D
    Public X, Y, Z As Double
    Public Sub New(x As Double, y As Double, z As Double)
        Me.X = x : Me.Y = y : Me.Z = z
    End Sub
End Class
