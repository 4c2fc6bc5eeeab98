' Drives an editor window that warps a foreground image onto four corner points drawn by a
' HomographyView over a background, and exports stills, settings files and ProRes video. The
' points come from one of two modes. The 3D mode projects rotation, position and scale sliders
' with a simple perspective. The manual mode uses four corner sliders plus an overall offset and
' scale. UpdateDeform chooses the mode by the selected tab and passes the result to the view's
' Render. The _isUpdating flag is shared by every path that writes sliders in bulk, so their
' ValueChanged events do not re-enter UpdateDeform until the caller calls it once. Start and end
' snapshots of the seventeen sliders are blended linearly for timed preview and for frame-by-frame
' rendering piped to ffmpeg.
Imports System.Diagnostics
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Class MainWindow


    ''' <summary>
    ''' One view serves on-screen preview and every export; its ForegroundSource also supplies the
    ''' image size that the default corners and the 3D model are built from.
    ''' </summary>
    Private _view As New HomographyView()
    ''' <summary>
    ''' UpdateDeform returns at once while this is True, and sets it itself so its own writes to the
    ''' corner sliders do not recurse.
    ''' </summary>
    Private _isUpdating As Boolean = False ' スライダー連動時の無限ループ防止

    Public Sub New()
        InitializeComponent()

        ' Viewをプレビューエリアに配置
        PreviewDisplay.Content = _view

        ' スライダーの値が変わるたびに描画更新を呼ぶ
        Dim sliders = {sldRotX, sldRotY, sldRotZ, sldPosX, sldPosY, sldScale, sldTLX, sldTLY, sldTRX, sldTRY, sldBLX, sldBLY, sldBRX, sldBRY, sldPosX2, sldPosY2, sldScale2}
        ' Every slider and every rotation-order button funnels into UpdateDeform; only Checked is
        ' hooked, which fires for the newly selected button.
        For Each s In sliders
            AddHandler s.ValueChanged, AddressOf OnUIChanged
        Next

        ' RadioButtonの値が変わったとき
        Dim RadioButtons = {rbZYX, rbZXY, rbYXZ, rbXYZ}
        For Each b In RadioButtons
            AddHandler b.Checked, AddressOf OnUIChanged
        Next

        ' When a tab gets focus the points are recomputed, so the preview follows that tab's mode.
        AddHandler Tab3D.GotFocus, Sub() UpdateDeform()
        AddHandler TabManual.GotFocus, Sub() UpdateDeform()

        ' The window takes focus so OnKeyDown receives the S and W shortcuts.
        Me.Focusable = True
        Me.Focus()

    End Sub

    Private Sub BtnLoadBack_Click(sender As Object, e As RoutedEventArgs)
        Dim d As New OpenFileDialog With {.Filter = "Images|*.jpg;*.png;*.bmp"}
        ' ShowDialog returns Nullable(Of Boolean); a cancelled dialog gives False and nothing
        ' changes. Only the background is swapped and redrawn; the corner sliders stay as they
        ' are.
        If d.ShowDialog() Then
            _view.BackgroundSource = New BitmapImage(New Uri(d.FileName))
            _view.Invalidate()
        End If
    End Sub

    Private Sub BtnLoadFore_Click(sender As Object, e As RoutedEventArgs)
        Dim d As New OpenFileDialog With {.Filter = "PNG Images|*.png"}
        If d.ShowDialog() = True Then
            LoadForegroundImage(d.FileName)
            loadfilename = d.FileName
        End If
    End Sub


    Private Sub PreviewCanvas_DragOver(sender As Object, e As DragEventArgs)
        ' Only file drops are accepted; marking the event Handled keeps the copy cursor.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
        End If
        e.Handled = True
    End Sub

    Private Sub PreviewCanvas_Drop(sender As Object, e As DragEventArgs)
        Dim files = CType(e.Data.GetData(DataFormats.FileDrop), String())
        If files IsNot Nothing AndAlso files.Length > 0 Then
            ' Only the first dropped file is used, and the extension is lower-cased so ".PNG"
            ' matches. A settings file returns early; other extensions are ignored.
            Dim fp = files(0)
            Dim ext = IO.Path.GetExtension(fp).ToLower()

            ' ドロップされたのが設定ファイル（.h3dp）の場合
            If ext = ".h3dp" Then
                LoadSettings(fp)
                Return
            End If

            ' 画像ファイルの場合
            If ext = ".png" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".bmp" Then
                LoadForegroundImage(fp)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets the foreground, centres its corners on a 1920×1080 canvas at its own pixel size, resets
    ''' the manual offset and scale, then redraws once. Example: an 800×600 image gives w=400,
    ''' h=300, so TL (560,240), TR (1360,240), BL (560,840), BR (1360,840). A load that throws is
    ''' reported in a message box.
    ''' </summary>
    Private Sub LoadForegroundImage(filePath As String)
        Try
            ' 画像読み込み
            Dim bmp As New BitmapImage(New Uri(filePath))
            _view.ForegroundSource = bmp
            loadfilename = filePath

            ' 画像サイズを取得
            Dim imgW As Double = bmp.PixelWidth
            Dim imgH As Double = bmp.PixelHeight

            ' デフォルトのコントロールポイント配置
            ' キャンバスの中央に画像が来るように配置する
            Dim w = imgW / 2
            Dim h = imgH / 2
            Dim cx As Double = 960
            Dim cy As Double = 540

            ' The eight corner writes and three resets would each fire OnUIChanged; the flag
            ' suppresses them so UpdateDeform runs once afterwards. The 3D sliders are not reset
            ' here.
            _isUpdating = True
            sldTLX.Value = cx - w : sldTLY.Value = cy - h
            sldTRX.Value = cx + w : sldTRY.Value = cy - h
            sldBLX.Value = cx - w : sldBLY.Value = cy + h
            sldBRX.Value = cx + w : sldBRY.Value = cy + h
            ' 全体補正もデフォルトへ
            sldPosX2.Value = 0
            sldPosY2.Value = 0
            sldScale2.Value = 100
            _isUpdating = False

            ' 描画更新
            UpdateDeform()

        Catch ex As Exception
            MessageBox.Show("画像の読み込みに失敗しました。" & vbCrLf & ex.Message)
        End Try
    End Sub

    ' スライダーが動いた時の処理
    Private Sub OnUIChanged(sender As Object, e As RoutedEventArgs)
        UpdateDeform()
    End Sub

    ''' <summary>
    ''' Builds four points in TL, TR, BL, BR order, the order Render receives them in.
    ''' </summary>
    Private Sub UpdateDeform()
        If _isUpdating Then Return
        _isUpdating = True

        Dim newpts(3) As Point

        ' ★3Dタブが選択されている場合、UI上の4点(TL, TR, BL, BR)をスライダーに反映する
        If Tab3D.IsSelected Then
            newpts = Calculate3DPoints()

            ' Update 2D sliders (TL, TR, BL, BR)
            sldTLX.Value = newpts(0).X : sldTLY.Value = newpts(0).Y
            sldTRX.Value = newpts(1).X : sldTRY.Value = newpts(1).Y
            sldBLX.Value = newpts(2).X : sldBLY.Value = newpts(2).Y
            sldBRX.Value = newpts(3).X : sldBRY.Value = newpts(3).Y
        Else
            ' Manual mode
            Dim corners(3) As Point
            corners(0) = New Point(sldTLX.Value, sldTLY.Value)
            corners(1) = New Point(sldTRX.Value, sldTRY.Value)
            corners(2) = New Point(sldBLX.Value, sldBLY.Value)
            corners(3) = New Point(sldBRX.Value, sldBRY.Value)

            ' The corners are scaled about their centroid, then shifted by the overall offset; the
            ' sliders keep the unscaled corners. Example: the 800×600 default has centroid
            ' (960,540). Scale 50 gives TL (960+(560−960)×0.5, 540+(240−540)×0.5) = (760,390), and
            ' PosX2 = 100 moves it to (860,390).
            Dim centerX = (corners(0).X + corners(1).X + corners(2).X + corners(3).X) / 4
            Dim centerY = (corners(0).Y + corners(1).Y + corners(2).Y + corners(3).Y) / 4
            Dim scale As Double = sldScale2.Value / 100.0
            Dim tx As Double = sldPosX2.Value
            Dim ty As Double = sldPosY2.Value

            For i As Integer = 0 To 3
                Dim scaledX = centerX + (corners(i).X - centerX) * scale
                Dim scaledY = centerY + (corners(i).Y - centerY) * scale
                newpts(i) = New Point(scaledX + tx, scaledY + ty)
            Next
        End If

        _view.Render(newpts)
        _isUpdating = False
    End Sub

    ''' <summary>
    ''' Models the foreground as a rectangle centred on the origin in the z=0 plane. It scales the
    ''' rectangle, rotates it in the order the radio buttons pick, then projects by dividing by
    ''' depth and centres it on (960,540) plus the position offset. Without a foreground the
    ''' rectangle defaults to 1920×1080.
    ''' </summary>
    Private Function Calculate3DPoints() As Point()
        ' --- 3D Perspective Calculation ---
        ' 中心座標
        Dim ax = 960.0
        Dim ay = 540.0
        ' A point at depth z is scaled by d/(d+z), so a smaller d exaggerates perspective.
        Dim d = 1500.0 ' 遠近感の強さ
        Dim imgw = 1920.0
        Dim imgh = 1080.0

        If Not _view.ForegroundSource Is Nothing Then
            imgw = _view.ForegroundSource.PixelWidth
            imgh = _view.ForegroundSource.PixelHeight
        End If

        Dim halfW As Double = imgw / 2
        Dim halfH As Double = imgh / 2

        ' 初期状態の4頂点 (Z=0平面)
        Dim pts(3) As Point3D
        pts(0) = New Point3D(-halfW, -halfH, 0) ' TL
        pts(1) = New Point3D(halfW, -halfH, 0)  ' TR
        pts(2) = New Point3D(-halfW, halfH, 0)  ' BL
        pts(3) = New Point3D(halfW, halfH, 0)   ' BR

        Dim newpts(3) As Point

        ' パラメータ取得
        Dim s = sldScale.Value / 100.0
        Dim tx = sldPosX.Value
        Dim ty = sldPosY.Value

        ' 角度をラジアンに変換
        Dim radX = sldRotX.Value * Math.PI / 180.0
        Dim radY = sldRotY.Value * Math.PI / 180.0
        Dim radZ = sldRotZ.Value * Math.PI / 180.0

        ' 回転行列
        For i As Integer = 0 To 3
            Dim x = pts(i).X * s
            Dim y = pts(i).Y * s
            Dim z = 0.0

            Dim nx, ny, nz As Double

            ' IsChecked is nullable and an unset value counts as false, so with no order button
            ' checked the final Else applies XYZ order. For nonzero angles, rotating X then Y
            ' gives a different result from Y then X.
            If rbZYX.IsChecked Then
                ' Order: ZYX
                ' Z軸回転 -> Y軸回転 -> X軸回転

                ' Z軸回転
                nx = x * Math.Cos(radZ) - y * Math.Sin(radZ)
                ny = x * Math.Sin(radZ) + y * Math.Cos(radZ)

                x = nx
                y = ny

                ' Y軸回転
                nx = x * Math.Cos(radY) + z * Math.Sin(radY)
                nz = -x * Math.Sin(radY) + z * Math.Cos(radY)

                x = nx
                z = nz

                ' X軸回転
                ny = y * Math.Cos(radX) - z * Math.Sin(radX)
                nz = y * Math.Sin(radX) + z * Math.Cos(radX)

                y = ny
                z = nz

            ElseIf rbZXY.IsChecked Then
                ' Order: ZXY
                ' Z軸回転 -> X軸回転 -> Y軸回転

                ' Z軸回転
                nx = x * Math.Cos(radZ) - y * Math.Sin(radZ)
                ny = x * Math.Sin(radZ) + y * Math.Cos(radZ)
                x = nx
                y = ny

                ' X軸回転
                ny = y * Math.Cos(radX) - z * Math.Sin(radX)
                nz = y * Math.Sin(radX) + z * Math.Cos(radX)
                y = ny
                z = nz

                ' Y軸回転
                nx = x * Math.Cos(radY) + z * Math.Sin(radY)
                nz = -x * Math.Sin(radY) + z * Math.Cos(radY)
                x = nx
                z = nz

            ElseIf rbYXZ.IsChecked Then
                ' Order: YXZ
                ' Y軸回転 -> X軸回転 -> Z軸回転

                ' Y軸回転
                nx = x * Math.Cos(radY) + z * Math.Sin(radY)
                nz = -x * Math.Sin(radY) + z * Math.Cos(radY)
                x = nx
                z = nz

                ' X軸回転
                ny = y * Math.Cos(radX) - z * Math.Sin(radX)
                nz = y * Math.Sin(radX) + z * Math.Cos(radX)
                y = ny
                z = nz

                ' Z軸回転
                nx = x * Math.Cos(radZ) - y * Math.Sin(radZ)
                ny = x * Math.Sin(radZ) + y * Math.Cos(radZ)
                x = nx
                y = ny

            Else ' rbXYZ.IsChecked
                ' Order: XYZ
                ' X軸回転 -> Y軸回転 -> Z軸回転

                ' X軸回転
                ny = y * Math.Cos(radX) - z * Math.Sin(radX)
                nz = y * Math.Sin(radX) + z * Math.Cos(radX)
                y = ny
                z = nz

                ' Y軸回転
                nx = x * Math.Cos(radY) + z * Math.Sin(radY)
                nz = -x * Math.Sin(radY) + z * Math.Cos(radY)
                x = nx
                z = nz

                ' Z軸回転
                nx = x * Math.Cos(radZ) - y * Math.Sin(radZ)
                ny = x * Math.Sin(radZ) + y * Math.Cos(radZ)
                x = nx
                y = ny

            End If

            ' 投影計算
            Dim sc = d / (d + z)
            newpts(i) = New Point(ax + tx + x * sc, ay + ty + y * sc)

        Next

        Return newpts

    End Function
    ''' <summary>
    ''' Restores neutral 3D values and the centred default corners, sized to the current foreground
    ''' or 1920×1080, with a single redraw at the end.
    ''' </summary>
    Private Sub BtnReset_Click(sender As Object, e As RoutedEventArgs)
        _isUpdating = True
        Dim imgw = 1920.0
        Dim imgh = 1080.0
        If Not _view.ForegroundSource Is Nothing Then
            imgw = _view.ForegroundSource.PixelWidth
            imgh = _view.ForegroundSource.PixelHeight
        End If

        ' 3D
        sldRotX.Value = 0
        sldRotY.Value = 0
        sldRotZ.Value = 0
        sldPosX.Value = 0
        sldPosY.Value = 0
        sldScale.Value = 100

        ' 2D
        Dim w = imgw / 2
        Dim h = imgh / 2
        Dim cx As Double = 960
        Dim cy As Double = 540
        sldTLX.Value = cx - w : sldTLY.Value = cy - h
        sldTRX.Value = cx + w : sldTRY.Value = cy - h
        sldBLX.Value = cx - w : sldBLY.Value = cy + h
        sldBRX.Value = cx + w : sldBRY.Value = cy + h
        sldPosX2.Value = 0 : sldPosY2.Value = 0 : sldScale2.Value = 100

        _isUpdating = False
        UpdateDeform()
    End Sub

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        ' Viewのレイアウトサイズに関係なく、1920x1080 ピクセルでレンダリング
        SaveImage()

    End Sub

    ''' <summary>
    ''' S saves and W toggles the guide overlay, but only while the window receives the key events.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.Key = Key.S Then
            SaveImage()
        End If

        ' W: ガイド表示切り替え
        If e.Key = Key.W Then
            _view.ShowGuide = Not _view.ShowGuide
            _view.Invalidate() ' または描画更新処理
        End If
    End Sub

    ''' <summary>
    ''' Path of the current foreground, empty until one loads; it gates saving and video rendering
    ''' and names their outputs beside the source file.
    ''' </summary>
    Private loadfilename As String


    ''' <summary>
    ''' Writes a 1920×1080 PNG and a matching .h3dp next to the foreground, e.g. logo.png gives
    ''' logo_3D.png and logo_3D.h3dp. An exception from the PNG write is not caught in this method.
    ''' </summary>
    Private Sub SaveImage()

        If String.IsNullOrEmpty(loadfilename) Then
            MessageBox.Show("前景画像を読み込んでください。")
            Return
        End If

        ' Export mode and a hidden guide are set before capture. The empty Invoke at Render
        ' priority below lets pending work of that priority and higher run first, so the captured
        ' frame reflects them.
        _view.IsExporting = True
        Dim originalGuide = _view.ShowGuide
        _view.ShowGuide = False

        ' Viewを再描画させるために、強制的に描画更新をかける
        _view.Invalidate()

        ' UIの描画処理が完了するのを待つ（重要：これをしないとガイドが写る場合があります）
        _view.Dispatcher.Invoke(Sub()
                                End Sub, Windows.Threading.DispatcherPriority.Render)

        ' レンダリングターゲットビットマップを作成 (幅, 高さ, DPI X, DPI Y, PixelFormat)
        Dim rtb As New RenderTargetBitmap(1920, 1080, 96, 96, PixelFormats.Pbgra32)

        ' Viewの内容をレンダリング
        rtb.Render(_view)

        ' ファイルに保存
        Dim savePath As String = Path.GetDirectoryName(loadfilename) & "\" & Path.GetFileNameWithoutExtension(loadfilename) & "_3D.png"

        ' 設定ファイル保存先のパスを追加
        Dim settingsPath As String = Path.GetDirectoryName(loadfilename) & "\" & Path.GetFileNameWithoutExtension(loadfilename) & "_3D.h3dp"
        ' FileMode.Create overwrites an existing output file.
        Using fs As New IO.FileStream(savePath, IO.FileMode.Create)
            Dim encoder As New PngBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(rtb))
            encoder.Save(fs)
        End Using

        ' 設定も同時に保存
        SaveSettings(settingsPath)
        ' Puts back the guide state the user had and redraws the on-screen view.
        _view.ShowGuide = originalGuide
        _view.IsExporting = False
        _view.Invalidate() ' または描画更新処理

        MessageBox.Show("Saved: " & savePath)

    End Sub
    ' 現在の状態(画像パス、スライダー値)を .h3dp に保存
    Private Sub SaveSettings(filePath As String)
        ' The format is one key=value per line: ImagePath, then ActiveTab (0 = 3D, 1 = Manual),
        ' then each slider by its Name. Values become text in the current culture, the same
        ' culture Double.Parse uses on load. Failures are shown, not thrown.
        Try
            Using writer As New IO.StreamWriter(filePath, False, System.Text.Encoding.UTF8)
                ' 画像パスを記録
                writer.WriteLine("ImagePath=" & loadfilename)

                ' タブの状態
                writer.WriteLine("ActiveTab=" & If(Tab3D.IsSelected, "0", "1"))

                ' スライダーの値を記録
                Dim sliders = {sldRotX, sldRotY, sldRotZ, sldPosX, sldPosY, sldScale, sldTLX, sldTLY, sldTRX, sldTRY, sldBLX, sldBLY, sldBRX, sldBRY, sldPosX2, sldPosY2, sldScale2}
                For Each s In sliders
                    writer.WriteLine(s.Name & "=" & s.Value)
                Next
            End Using
        Catch ex As Exception
            MessageBox.Show("設定の保存に失敗しました: " & ex.Message)
        End Try
    End Sub

    ' .h3dp から設定を読み込み、画像も復元する
    Private Sub BtnLoadConfig_Click(sender As Object, e As RoutedEventArgs)
        Dim d As New OpenFileDialog With {.Filter = "Config Files|*.h3dp"}
        If d.ShowDialog() = True Then
            LoadSettings(d.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Parses key=value lines into a dictionary and loads the image if its path still exists. It
    ''' then applies any slider values and the tab, redrawing once at the end. Missing keys leave
    ''' current values. A non-numeric value makes Double.Parse throw, and sliders already set keep
    ''' their new values.
    ''' </summary>
    Private Sub LoadSettings(filePath As String)
        Try
            Dim lines = IO.File.ReadAllLines(filePath)
            Dim dict As New Dictionary(Of String, String)

            For Each line In lines
                ' Each line is split at its first '=' only, so a value keeps any '=' of its own.
                ' Lines with no '=' are skipped. A repeated key keeps its last value.
                Dim parts = line.Split("="c, 2)
                If parts.Length = 2 Then
                    dict(parts(0)) = parts(1)
                End If
            Next

            _isUpdating = True ' UI更新中は一旦止める

            ' 1. 画像読み込み
            If dict.ContainsKey("ImagePath") AndAlso IO.File.Exists(dict("ImagePath")) Then
                ' This resets the corners and manual offset and scale, so the saved slider values
                ' applied next override its defaults.
                LoadForegroundImage(dict("ImagePath"))
                _isUpdating = True ' LoadForegroundImage内で解除されるため再設定
            End If

            ' 2. スライダー復元
            Dim sliders = {sldRotX, sldRotY, sldRotZ, sldPosX, sldPosY, sldScale, sldTLX, sldTLY, sldTRX, sldTRY, sldBLX, sldBLY, sldBRX, sldBRY, sldPosX2, sldPosY2, sldScale2}
            For Each s In sliders
                If dict.ContainsKey(s.Name) Then
                    s.Value = Double.Parse(dict(s.Name))
                End If
            Next

            ' 3. タブ復元
            If dict.ContainsKey("ActiveTab") Then
                ' Any ActiveTab value other than "0" selects the Manual tab.
                If dict("ActiveTab") = "0" Then Tab3D.IsSelected = True Else TabManual.IsSelected = True
            End If

            _isUpdating = False
            UpdateDeform()

        Catch ex As Exception
            ' The flag is cleared on failure too; otherwise every later slider move would be
            ' ignored.
            _isUpdating = False
            MessageBox.Show("設定の読み込みに失敗しました。" & vbCrLf & ex.Message)
        End Try
    End Sub
    ' 現在の全パラメータを辞書に保存する
    Private Function GetCurrentParams() As Dictionary(Of String, Double)
        ' Keys are slider Names, matching what ApplyInterpolatedParams and the settings file use;
        ' Add would throw if two sliders shared a Name.
        Dim p As New Dictionary(Of String, Double)
        Dim sliders = {sldRotX, sldRotY, sldRotZ, sldPosX, sldPosY, sldScale, sldTLX, sldTLY, sldTRX, sldTRY, sldBLX, sldBLY, sldBRX, sldBRY, sldPosX2, sldPosY2, sldScale2}
        For Each s In sliders
            p.Add(s.Name, s.Value)
        Next
        Return p
    End Function

    ' 開始地点を記録
    Private Sub BtnSetStart_Click(sender As Object, e As RoutedEventArgs)
        ' A new dictionary of values, so later slider moves do not alter it; setting the start
        ' again replaces it.
        _startParams = GetCurrentParams()
        MessageBox.Show("開始位置を記録しました。")
    End Sub

    ' 終了地点を記録
    Private Sub BtnSetEnd_Click(sender As Object, e As RoutedEventArgs)
        _endParams = GetCurrentParams()
        MessageBox.Show("終了位置を記録しました。")
    End Sub

    ' 指定された倍率(0.0～1.0)でパラメータを補間して適用
    Private Sub ApplyInterpolatedParams(ratio As Double)
        ' Each slider is blended as start + (end − start) × ratio, e.g. RotX 0 → 90 at ratio 0.5
        ' gives 45. Sliders missing from either snapshot keep their value. In the 3D tab
        ' UpdateDeform then overwrites the blended corner sliders with the projection, so the
        ' selected tab decides which group drives the motion.
        Dim sliders = {sldRotX, sldRotY, sldRotZ, sldPosX, sldPosY, sldScale, sldTLX, sldTLY, sldTRX, sldTRY, sldBLX, sldBLY, sldBRX, sldBRY, sldPosX2, sldPosY2, sldScale2}

        _isUpdating = True
        For Each s In sliders
            If _startParams.ContainsKey(s.Name) AndAlso _endParams.ContainsKey(s.Name) Then
                s.Value = _startParams(s.Name) + (_endParams(s.Name) - _startParams(s.Name)) * ratio
            End If
        Next
        _isUpdating = False
        UpdateDeform()
    End Sub
    ' 開始・終了地点のパラメータを保持
    Private _startParams As New Dictionary(Of String, Double)
    Private _endParams As New Dictionary(Of String, Double)
    ' プレビュー再生
    Private Async Sub BtnPreview_Click(sender As Object, e As RoutedEventArgs)
        ' Both snapshots must exist, and txtFrameCount must hold a positive integer.
        If _startParams.Count = 0 OrElse _endParams.Count = 0 Then
            MessageBox.Show("開始地点と終了地点を記録してください。")
            Return
        End If

        Dim frames As Integer
        If Not Integer.TryParse(txtFrameCount.Text, frames) OrElse frames <= 0 Then
            MessageBox.Show("有効なフレーム数を入力してください。")
            Return
        End If

        Dim originalGuide As Boolean = _view.ShowGuide
        _view.ShowGuide = False
        _view.IsExporting = False
        btnPreview.IsEnabled = False

        Dim sw As New Stopwatch()
        ' フレームレート (30fps基準として算出)
        Dim targetFps As Double = 30.0
        Dim msPerFrame As Double = 1000.0 / targetFps
        sw.Start()

        Try
            ' The loop runs frames+1 steps so ratio reaches both ends; / gives a Double, e.g.
            ' frames=30 yields 0, 1/30, …, 1. The box is overwritten with each step and ends at
            ' frames, so a repeat run uses the same count.
            For i As Integer = 0 To frames
                txtFrameCount.Text = i.ToString()
                ' 最後が1.0になるよう計算
                Dim ratio As Double = i / frames
                ApplyInterpolatedParams(ratio)

                ' 視覚的なプレビューのためUI更新（補間中は重いのでViewの再描画も明示）
                _view.Invalidate()
                _view.Dispatcher.Invoke(Sub()
                                        End Sub, Windows.Threading.DispatcherPriority.Render)

                ' 次のフレームの発火時刻までの待機時間を計算
                Dim nextFrameTime As Double = (i + 1) * msPerFrame
                Dim delay As Integer = CInt(Math.Max(0, nextFrameTime - sw.ElapsedMilliseconds))
                If delay > 0 Then
                    Await Task.Delay(delay)
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("プレビュー中にエラーが発生しました:" & vbCrLf & ex.Message)
        Finally
            ' Runs after success or error, restoring the guide and re-enabling the button.
            sw.Stop()
            _view.ShowGuide = originalGuide
            _view.Invalidate()
            btnPreview.IsEnabled = True
        End Try
    End Sub
    ' FFmpeg
    Private Async Sub BtnStartRender_Click(sender As Object, e As RoutedEventArgs)
        ' Same checks as preview plus a loaded foreground, which names the output: logo.png gives
        ' logo_3Danim.mov, which -y lets ffmpeg overwrite.
        If _startParams.Count = 0 OrElse _endParams.Count = 0 Then
            MessageBox.Show("開始と終了の地点を設定してください。")
            Return
        End If

        Dim frames As Integer
        If Not Integer.TryParse(txtFrameCount.Text, frames) OrElse frames <= 0 Then
            MessageBox.Show("有効なフレーム数を入力してください。")
            Return
        End If

        If String.IsNullOrEmpty(loadfilename) Then
            MessageBox.Show("前景画像を読み込んでください。")
            Return
        End If

        btnStartRender.IsEnabled = False
        Dim savePath As String = Path.GetDirectoryName(loadfilename) & "\" & Path.GetFileNameWithoutExtension(loadfilename) & "_3Danim.mov"

        ' FFmpeg コマンド。透過(yuv444p10le、ProRes 4444)。
        ' ※ProRes 4444 を有効にするため .mov コンテナとしています。
        Dim args = $"-f rawvideo -pixel_format bgra -video_size 1920x1080 -framerate 30 -i - -c:v prores_ks -profile:v 4 -pix_fmt yuva444p10le -y ""{savePath}"""

        ' Standard input is redirected so raw frames go straight into ffmpeg's "-i -" input; no
        ' console window is shown.
        Dim psi As New ProcessStartInfo("ffmpeg.exe", args)
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.CreateNoWindow = True

        Dim originalGuide As Boolean = _view.ShowGuide
        _view.ShowGuide = False
        _view.Invalidate()

        ' Yields once to the dispatcher so the disabled button and guide change can be drawn
        ' before the loop. The loop itself runs on the UI thread without awaiting.
        Await Task.Yield()

        ' バックグラウンドでレンダリングが行えるように工夫する必要がありますが、
        ' 今回はUIスレッドで描画を行いながら、ストリームに書き込みます。
        _view.IsExporting = True

        Try
            Using proc As Process = Process.Start(psi)
                Dim input As Stream = proc.StandardInput.BaseStream
                ' One reusable buffer of 1920×4×1080 = 8,294,400 bytes with a 7680-byte stride.
                ' Its size must match -video_size and bgra in the arguments.
                Dim pixelData(1920 * 4 * 1080 - 1) As Byte

                ' Writes frames+1 frames at the 30 fps declared to ffmpeg, e.g. frames=60 gives 61
                ' frames, just over two seconds.
                For i As Integer = 0 To frames
                    ' 進行状況をUIに反映
                    txtFrameCount.Text = CStr(i)

                    Dim ratio As Double = i / frames
                    ApplyInterpolatedParams(ratio)

                    ' UIの描画とBitmap生成（同期）
                    _view.Dispatcher.Invoke(Sub()
                                            End Sub, Windows.Threading.DispatcherPriority.Render)

                    Dim rtb As New RenderTargetBitmap(1920, 1080, 96, 96, PixelFormats.Pbgra32)
                    rtb.Render(_view) ' 注意: IsExporting=Trueなので背景透過が出ます
                    ' FFmpeg reads "bgra" as straight alpha, so the premultiplied Pbgra32 pixels are converted to Bgra32.
                    Dim straight As New FormatConvertedBitmap(rtb, PixelFormats.Bgra32, Nothing, 0)
                    straight.CopyPixels(pixelData, 1920 * 4, 0)

                    input.Write(pixelData, 0, pixelData.Length)
                Next

                ' Closing stdin signals end of input to ffmpeg; WaitForExit then holds until the
                ' file is finished, before the completion message.
                input.Flush()
                input.Close()

                proc.WaitForExit()
            End Using

            _view.IsExporting = False
            _view.Invalidate()
            MessageBox.Show("動画作成完了: " & savePath)

        Catch ex As Exception
            ' Export mode is cleared on both paths; the guide and button are restored in Finally.
            _view.IsExporting = False
            _view.Invalidate()
            MessageBox.Show("エラー: " & ex.Message)
        Finally
            _view.ShowGuide = originalGuide
            btnStartRender.IsEnabled = True
        End Try
    End Sub
End Class
