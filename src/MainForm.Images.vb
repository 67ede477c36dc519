Imports System.ComponentModel
Imports ShoppingImageAiPro.Models
Imports ShoppingImageAiPro.Services

Partial Public Class MainForm
    ''' <summary>
    ''' AddPaths compares lower-cased extensions against these, so entries must stay lower case.
    ''' </summary>
    Private Shared ReadOnly ImageExtensions As String() = {".jpg", ".jpeg", ".png", ".bmp", ".gif", ".tif", ".tiff"}
    ''' <summary>
    ''' The item the preview shows, set only by ShowItem; Nothing when the preview is empty.
    ''' </summary>
    Private _currentItem As ImageWorkItem

    Private Sub AddFiles(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog() With {
            .Multiselect = True,
            .Filter = "이미지 파일|*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.tif;*.tiff|모든 파일|*.*"
        }
            ' The filter also allows all files, but AddPaths drops any path whose extension is not
            ' in ImageExtensions.
            If dialog.ShowDialog(Me) = DialogResult.OK Then AddPaths(dialog.FileNames)
        End Using
    End Sub

    Private Sub AddFolder(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog()
            ' The chosen folder goes to AddPaths as a single entry, which expands it.
            If dialog.ShowDialog(Me) = DialogResult.OK Then AddPaths({dialog.SelectedPath})
        End Using
    End Sub

    Private Sub ImageDragEnter(sender As Object, e As DragEventArgs)
        ' Only file drops are accepted; any other data gets no drop effect.
        e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Private Sub ImageDragDrop(sender As Object, e As DragEventArgs)
        ' TryCast yields Nothing for drop data that is not a string array, and such a drop is
        ' ignored.
        Dim paths = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If paths IsNot Nothing Then AddPaths(paths)
    End Sub

    ''' <summary>
    ''' Files and folders (their own image files) become items; a path already listed is skipped.
    ''' </summary>
    Private Sub AddPaths(paths As IEnumerable(Of String))
        Dim files As New List(Of String)()
        For Each entry In paths
            If Directory.Exists(entry) Then
                ' A folder's files are sorted by name, ignoring case, so rows appear in a stable
                ' order. Files given directly keep their given order, and paths that are neither
                ' file nor folder are skipped.
                files.AddRange(Directory.GetFiles(entry).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase))
            ElseIf File.Exists(entry) Then
                files.Add(entry)
            End If
        Next
        Dim added As New List(Of ImageWorkItem)()
        ' Full paths make differently written paths compare equal. AddItemRow puts each item into
        ' _items at once, so a file given twice in one call is also added only once: dropping
        ' folder D together with file D\a.png adds a.png a single time.
        For Each filePath In files.Select(Function(f) Path.GetFullPath(f))
            ' The extension is lower-cased first, so "photo.JPG" matches ".jpg".
            If Not ImageExtensions.Contains(Path.GetExtension(filePath).ToLowerInvariant()) Then Continue For
            If _items.Any(Function(i) String.Equals(i.FilePath, filePath, StringComparison.OrdinalIgnoreCase)) Then Continue For
            Dim item As New ImageWorkItem() With {.FilePath = filePath}
            AddItemRow(item)
            added.Add(item)
        Next
        ' Not awaited: AddPaths returns with the rows in place while thumbnails load in the
        ' background.
        LoadThumbnailsAsync(added)
    End Sub

    Private Sub AddItemRow(item As ImageWorkItem)
        ' The columns are name, status and product code, and other code writes SubItems(1) and
        ' SubItems(2) by position. ImageKey names a key that LoadThumbnailsAsync adds to the image
        ' list later. The handler attached here must be removed wherever the item leaves the list,
        ' as RemoveSelected and LoadProject do.
        _items.Add(item)
        Dim row As New ListViewItem({Path.GetFileName(item.FilePath), item.StatusMessage, item.ProductCode}) With {
            .Tag = item,
            .Checked = item.SelectedForAi,
            .ImageKey = item.FilePath,
            .ToolTipText = item.FilePath
        }
        _listImages.Items.Add(row)
        AddHandler item.PropertyChanged, AddressOf ItemPropertyChanged
    End Sub

    Private Function FindRow(item As ImageWorkItem) As ListViewItem
        ' Rows are matched by reference on Tag, with one linear scan per call.
        Return _listImages.Items.Cast(Of ListViewItem)().FirstOrDefault(Function(r) r.Tag Is item)
    End Function

    ''' <summary>
    ''' Thumbnails are made off the UI thread; a file that cannot be read shows its error in its row.
    ''' </summary>
    Private Async Sub LoadThumbnailsAsync(items As List(Of ImageWorkItem))
        For Each item In items
            ' Thumbnails are made one at a time. The path is copied into a local so the worker
            ' lambda does not read the item.
            Dim filePath = item.FilePath
            Using thumbnail = Await Task.Run(Function() MakeThumbnail(filePath))
                Dim row = FindRow(item)
                ' The row is looked up after the await, because the item may have been removed or
                ' the form closed meanwhile. In either case the result is simply disposed.
                If row Is Nothing OrElse IsDisposed Then Continue For
                If thumbnail.Image IsNot Nothing Then
                    ' A clone goes into the image list, so it owns a bitmap apart from the result
                    ' that the Using block disposes.
                    _imageList.Images.Add(filePath, CType(thumbnail.Image.Clone(), Bitmap))
                    row.ImageKey = filePath
                Else
                    ' A file that could not be read gets the error in its status column instead of
                    ' a thumbnail.
                    row.SubItems(1).Text = "읽기 실패: " & thumbnail.ErrorMessage
                End If
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Shared and free of form state, so it can run on a pool thread. Errors are returned in the
    ''' result rather than thrown.
    ''' </summary>
    Private Shared Function MakeThumbnail(filePath As String) As ThumbnailResult
        Dim result As New ThumbnailResult() With {.FilePath = filePath}
        Try
            Using source = ImageUtility.LoadBitmapUnlocked(filePath)
                ' Fits the image inside 48×48, keeping its shape, and centers it. For example,
                ' 200×100 gives scale 0.24, so a 48×24 image is drawn at (0,12).
                Dim scale = Math.Min(48.0 / source.Width, 48.0 / source.Height)
                ' Math.Max keeps a very thin image visible. For example, 1000×10 gives scale
                ' 0.048, so the height is 0.48, CInt rounds it to 0, and it becomes 1.
                Dim w = Math.Max(1, CInt(source.Width * scale)), h = Math.Max(1, CInt(source.Height * scale))
                Dim thumb As New Bitmap(48, 48, Imaging.PixelFormat.Format32bppArgb)
                Using g = Graphics.FromImage(thumb)
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    g.DrawImage(source, New Rectangle((48 - w) \ 2, (48 - h) \ 2, w, h))
                End Using
                result.Image = thumb
            End Using
        Catch ex As Exception
            result.ErrorMessage = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Items change status on worker threads too, so the row is updated on the UI thread.
    ''' </summary>
    Private Sub ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Checked before BeginInvoke, which cannot be used on a disposed form.
        If IsDisposed Then Return
        If InvokeRequired Then
            ' Re-enters this method on the UI thread and returns at once, so the worker thread is
            ' not held.
            BeginInvoke(New Action(Sub() ItemPropertyChanged(sender, e)))
            Return
        End If
        Dim item = DirectCast(sender, ImageWorkItem)
        Dim row = FindRow(item)
        If row Is Nothing Then Return
        ' Only the status and tooltip follow property changes; ImportExcel writes the product code
        ' column directly.
        row.SubItems(1).Text = item.StatusMessage
        row.ToolTipText = item.FilePath & Environment.NewLine & item.StatusMessage
    End Sub

    Private Sub RemoveSelected(sender As Object, e As EventArgs)
        ' Acts on checked rows, the same check that marks an item for AI. ToList copies them first
        ' because rows are removed inside the loop.
        For Each row In _listImages.CheckedItems.Cast(Of ListViewItem)().ToList()
            Dim item = DirectCast(row.Tag, ImageWorkItem)
            ' Detaching keeps later status changes of a removed item from reaching this form.
            RemoveHandler item.PropertyChanged, AddressOf ItemPropertyChanged
            _items.Remove(item)
            _listImages.Items.Remove(row)
            If _imageList.Images.ContainsKey(item.FilePath) Then _imageList.Images.RemoveByKey(item.FilePath)
            ' Clearing the preview drops the reference to an item no longer in the list.
            If item Is _currentItem Then ShowItem(Nothing)
        Next
    End Sub

    Private Sub SetAllProcessingMode(useAi As Boolean)
        For Each row As ListViewItem In _listImages.Items
            ' Only the rows change here. Each item's SelectedForAi follows through
            ' ImageCheckedChanged, which copies a row's check into its item.
            row.Checked = useAi
        Next
    End Sub

    Private Sub ImageCheckedChanged(sender As Object, e As ItemCheckedEventArgs)
        Dim item = TryCast(e.Item.Tag, ImageWorkItem)
        ' TryCast skips a row whose Tag is not an item.
        If item IsNot Nothing Then item.SelectedForAi = e.Item.Checked
    End Sub

    Private Sub ImageSelectionChanged(sender As Object, e As EventArgs)
        ' Only the first selected row is shown; with none selected, the preview is cleared.
        ShowItem(If(_listImages.SelectedItems.Count = 0, Nothing, TryCast(_listImages.SelectedItems(0).Tag, ImageWorkItem)))
    End Sub

    ''' <summary>
    ''' Shows the item's image with its translation's regions; Nothing clears the preview.
    ''' </summary>
    Private Sub ShowItem(item As ImageWorkItem)
        ' _currentItem is set even when the image then fails to load, so region commands still act
        ' on this item.
        _currentItem = item
        If item Is Nothing Then
            _preview.ClearImage()
            Return
        End If
        Try
            _preview.SetOwnedImage(ImageUtility.LoadBitmapUnlocked(item.FilePath))
            ' The preview gets the translation's own region list, so edits in the preview change
            ' the translation directly. Without a translation it gets a new list, which
            ' PreviewRegionAdded later wraps in one.
            _preview.Regions = If(item.Translation Is Nothing, New List(Of TranslationRegion)(), item.Translation.Regions)
            RefreshTranslatedView()
        Catch ex As Exception
            _preview.ClearImage()
            _lblStatus.Text = AppLogger.Sanitize("이미지를 열 수 없습니다: " & ex.Message)
        End Try
    End Sub

    Private Sub ResizeImageListColumns(sender As Object, e As EventArgs)
        If _listImages.Columns.Count < 3 Then Return
        ' The file-name column takes the width left over, at least 60. For example, a 400-pixel
        ' list with columns of 120 and 100 gives 400 - 120 - 100 - 4 = 176.
        _listImages.Columns(0).Width = Math.Max(60, _listImages.ClientSize.Width - _listImages.Columns(1).Width - _listImages.Columns(2).Width - 4)
    End Sub

    Private Sub ImportExcel(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog() With {.Filter = "Excel 파일|*.xlsx"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Mappings are looked up by file name without its folder, so two listed files with
                ' the same name get the same code.
                Dim mappings = New ExcelMappingService().LoadMappings(dialog.FileName)
                Dim matched = 0
                For Each row As ListViewItem In _listImages.Items
                    Dim item = DirectCast(row.Tag, ImageWorkItem)
                    Dim code As String = Nothing
                    If mappings.TryGetValue(Path.GetFileName(item.FilePath), code) Then
                        item.ProductCode = code
                        ' The column is set here because ItemPropertyChanged updates only the
                        ' status column.
                        row.SubItems(2).Text = code
                        matched += 1
                    End If
                Next
                MessageBox.Show(Me, matched & "개 이미지에 상품코드를 적용했습니다.", "Excel 상품코드", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                ShowWarning("Excel 상품코드", ex)
            End Try
        End Using
    End Sub

    Private Sub SaveProject(sender As Object, e As EventArgs)
        Using dialog As New SaveFileDialog() With {.Filter = "프로젝트 파일|*.json", .FileName = "project.json"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Call New ProjectFileService().Save(dialog.FileName, _settings, _items)
                _lblStatus.Text = "프로젝트를 저장했습니다: " & dialog.FileName
            Catch ex As Exception
                ShowWarning("프로젝트 저장", ex)
            End Try
        End Using
    End Sub

    Private Sub LoadProject(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog() With {.Filter = "프로젝트 파일|*.json"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim project As ImageProjectFile
            Try
                ' The file is loaded before anything is cleared, so a failed load leaves the
                ' current list and settings as they were.
                project = New ProjectFileService().Load(dialog.FileName)
            Catch ex As Exception
                MessageBox.Show(Me, AppLogger.Sanitize("프로젝트를 열 수 없습니다: " & ex.Message), "프로젝트 열기", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
            ' The preview is cleared and the old items' handlers are detached before the list is
            ' emptied, so none of them can touch rows afterwards.
            ShowItem(Nothing)
            For Each item In _items
                RemoveHandler item.PropertyChanged, AddressOf ItemPropertyChanged
            Next
            _items.Clear()
            _listImages.Items.Clear()
            _imageList.Images.Clear()
            ' The loaded settings replace the object; a run already under way keeps the one it
            ' captured.
            _settings = project.Settings
            ApplySettingsToControls()
            For Each item In project.Items
                AddItemRow(item)
            Next
            ' Thumbnails for the loaded items load in the background, as in AddPaths.
            LoadThumbnailsAsync(project.Items)
            _lblStatus.Text = "프로젝트를 열었습니다: " & dialog.FileName
        End Using
    End Sub

    Private Sub RefreshPresetNames()
        _cmbPreset.Items.Clear()
        _cmbPreset.Items.AddRange(New PresetManager().GetNames().ToArray())
        ' The text is set after refilling, so the last used name shows even if it is no longer in
        ' the list.
        _cmbPreset.Text = _settings.LastPresetName
    End Sub

    Private Sub SavePreset(sender As Object, e As EventArgs)
        Try
            Call New PresetManager().Save(_cmbPreset.Text, _settings)
            ' The name is stored trimmed, which DeletePreset relies on when it compares against
            ' the trimmed box text.
            _settings.LastPresetName = _cmbPreset.Text.Trim()
            RefreshPresetNames()
        Catch ex As Exception
            ShowWarning("프리셋", ex)
        End Try
    End Sub

    Private Sub LoadPreset(sender As Object, e As EventArgs)
        Try
            Dim preset = New PresetManager().Load(_cmbPreset.Text)
            ' The preset's settings replace _settings as a whole, and its name becomes the last
            ' used one.
            _settings = preset.Settings
            _settings.LastPresetName = preset.Name
            ApplySettingsToControls()
            _lblStatus.Text = "프리셋을 불러왔습니다: " & preset.Name
        Catch ex As Exception
            ShowWarning("프리셋", ex)
        End Try
    End Sub

    Private Sub DeletePreset(sender As Object, e As EventArgs)
        Call New PresetManager().Delete(_cmbPreset.Text)
        ' The last used name is cleared only when it matches the deleted name exactly, case
        ' included.
        If String.Equals(_settings.LastPresetName, _cmbPreset.Text.Trim(), StringComparison.Ordinal) Then _settings.LastPresetName = String.Empty
        RefreshPresetNames()
    End Sub
End Class
