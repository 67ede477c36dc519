Imports ShoppingImageAiPro.Controls

''' <summary>
''' The main window, created behind the sign-in with a session made here, as Program does.
''' </summary>
Public Class MainFormTests
    Private Shared Function OpenForm() As MainForm
        ' Show raises Load, and DoEvents drains the queued messages, so the form's controls are
        ' filled in before a test reads its private fields.
        Dim form As New MainForm(NewSession(), New EltatecApiClient())
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Public Sub SettingsSurviveClosingAndOpeningTheWindow()
        Dim form = OpenForm()
        ' The title must show the user name and expiry date that NewSession supplies.
        Assert.Contains("테스터", form.Text)
        Assert.Contains("2027-12-31", form.Text)
        CType(GetField(form, "_nudQuality"), NumericUpDown).Value = 77
        CType(GetField(form, "_cmbWatermarkPosition"), ComboBox).SelectedIndex = 0
        ' The two keys differ only in case. After reopening, the "Charger" lookup must give the
        ' later value, so keys are matched ignoring case and the last line wins.
        CType(GetField(form, "_txtFixedDictionary"), TextBox).Text = "charger=충전기" & Environment.NewLine & "CHARGER=어댑터"
        ' Closing must persist these control values, because the next form is built from scratch
        ' and has to read them back.
        form.Close()
        form = OpenForm()
        Dim settings = CType(GetField(form, "_settings"), AppSettings)
        Assert.Equal(77, CType(GetField(form, "_nudQuality"), NumericUpDown).Value)
        ' Index 0 of the watermark position list maps to TopLeft.
        Assert.Equal(WatermarkPosition.TopLeft, settings.WatermarkPosition)
        Assert.Equal("어댑터", settings.FixedDictionary("Charger"))
        form.Close()
    End Sub

    <Fact>
    Public Sub ImagesAreAddedOnceWithThumbnailsAndCheckedOnesRemoved()
        Dim folder = NewFolder(), subFolder = Path.Combine(folder, "more")
        Directory.CreateDirectory(subFolder)
        ' The folder holds three images. The subfolder holds two more images, a text file and a
        ' .jpg that is not a picture.
        Dim files = {"a.png", "b.png", "c.png"}.Select(Function(n) MakeTextImage(Path.Combine(folder, n), 60, 40)).ToList()
        MakeTextImage(Path.Combine(subFolder, "d.png"), 60, 40)
        MakeTextImage(Path.Combine(subFolder, "e.png"), 60, 40)
        File.WriteAllText(Path.Combine(subFolder, "notes.txt"), "not an image")
        File.WriteAllText(Path.Combine(subFolder, "broken.jpg"), "not a picture")
        Dim form = OpenForm()
        Invoke(form, "AddPaths", files)
        ' Adding the subfolder and a.png again gives 6 items: a.png is not duplicated, notes.txt
        ' is skipped, and broken.jpg is listed because it has an image extension.
        Invoke(form, "AddPaths", New List(Of String) From {subFolder, files(0)})
        Dim items = CType(GetField(form, "_items"), List(Of ImageWorkItem))
        Dim list = CType(GetField(form, "_listImages"), ListView)
        Assert.Equal(6, items.Count)
        ' Thumbnails load after AddPaths returns, so the test pumps messages. Only 5 of the 6
        ' files yield a thumbnail, and the fourth row, broken.jpg, must show a read-failure
        ' status.
        PumpUntil(Function() CType(GetField(form, "_imageList"), ImageList).Images.Count = 5 AndAlso list.Items(3).SubItems(1).Text.StartsWith("읽기 실패"))

        ' Passing False clears SelectedForAi on every item. Checking a single row must set it
        ' again for that item only.
        Invoke(form, "SetAllProcessingMode", False)
        Assert.All(items, Sub(i) Assert.False(i.SelectedForAi))
        list.Items(1).Checked = True
        Assert.True(items(1).SelectedForAi)
        ' Changing an item's StatusMessage must reach its list row without any other call.
        items(2).StatusMessage = "상태 변경"
        PumpUntil(Function() list.Items(2).SubItems(1).Text = "상태 변경")
        ' RemoveSelected drops the checked row, b.png, taking the list from 6 items to 5.
        Invoke(form, "RemoveSelected", Nothing, EventArgs.Empty)
        Assert.Equal(5, items.Count)
        Assert.DoesNotContain(items, Function(i) i.FilePath.EndsWith("b.png"))
        form.Close()
    End Sub

    <Fact>
    Public Sub BatchGoesOnAfterAFailureAndStopCancelsTheRest()
        Dim folder = NewFolder()
        ' a.jpg is another listed original in the output folder: a.png's output must not take its name.
        Dim items = {"a.png", "b.png", "a.jpg", "d.png"}.Select(Function(n, i) New ImageWorkItem With {.FilePath = MakeTextImage(Path.Combine(folder, n), 80 + i * 10, 40)}).ToList()
        ' b.png is overwritten with text so that its processing fails partway through the batch.
        File.WriteAllText(items(1).FilePath, "broken")
        Dim original = File.ReadAllBytes(items(2).FilePath)
        Dim form = OpenForm()
        CType(GetField(form, "_items"), List(Of ImageWorkItem)).AddRange(items)
        Dim settings = CType(GetField(form, "_settings"), AppSettings)
        settings.OutputFolder = folder
        ' ProcessGeneralAsync is a private shared method, so it is reached by reflection and
        ' invoked with a Nothing target.
        Dim processGeneral = GetType(MainForm).GetMethod("ProcessGeneralAsync", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        ' The reserved paths are computed for all four items before the run. This is what keeps
        ' a.png's output off the listed a.jpg.
        Dim used = Invoke(form, "ReservedOutputPaths", items)
        Dim work As Func(Of ImageWorkItem, BatchSummary, CancellationToken, Task) =
            Async Function(item, batch, token)
                Await CType(processGeneral.Invoke(Nothing, {item, settings, used, batch, token}), Task)
                ' Stopping right after the third item must cancel only d.png.
                If item Is items(2) Then Invoke(form, "StopWork", Nothing, EventArgs.Empty)
            End Function
        Dim run = CType(Invoke(form, "RunItemsAsync", items, work), Task(Of BatchSummary))
        PumpUntil(Function() run.IsCompleted)
        ' b.png's failure must not stop the batch, so a.jpg after it still completes.
        Assert.Equal({ImageJobStatus.Completed, ImageJobStatus.Failed, ImageJobStatus.Completed, ImageJobStatus.Cancelled}, items.Select(Function(i) i.Status).ToArray())
        Assert.Equal(2, run.Result.Success)
        Assert.Equal(1, run.Result.Failed)
        Assert.Equal(1, run.Result.Cancelled)
        ' a.jpg lies in the output folder under a .jpg name, yet its own bytes must be untouched.
        Assert.Equal(original, File.ReadAllBytes(items(2).FilePath))
        ' a.png cannot take a.jpg, which is a listed original, so it gets a_2.jpg. a.jpg then
        ' finds a_2.jpg taken and gets a_3.jpg. The widths 80 and 100 confirm which source went
        ' where.
        Assert.Equal({Path.Combine(folder, "a_2.jpg"), Path.Combine(folder, "a_3.jpg")}, {items(0).OutputPath, items(2).OutputPath})
        Using first As New Bitmap(items(0).OutputPath), second As New Bitmap(items(2).OutputPath)
            Assert.Equal({80, 100}, {first.Width, second.Width})
        End Using
        ' Saving one item alone (or retrying it) also keeps off the other items' outputs, not its own.
        Dim reserved = CType(Invoke(form, "ReservedOutputPaths", New Object() {New ImageWorkItem() {items(2)}}), HashSet(Of String))
        Assert.Contains(items(0).OutputPath, reserved)
        Assert.DoesNotContain(items(2).OutputPath, reserved)
        Assert.Equal("작업 중지", CType(GetField(form, "_lblStatus"), Label).Text)
        ' The cancelled item counts toward the total of 4 but appears under no other heading.
        Assert.Equal("전체 4 | 완료 2 | 실패 1 | 검토필요 0", CType(GetField(form, "_lblSummary"), Label).Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub DrawnRegionStartsATranslationAndEditsShowInTheTranslatedView()
        Dim folder = NewFolder()
        Dim image = MakeTextImage(Path.Combine(folder, "r.png"), 300, 120, ("OLD", 20, 30))
        Dim form = OpenForm()
        Invoke(form, "AddPaths", New List(Of String) From {image})
        Dim list = CType(GetField(form, "_listImages"), ListView)
        ' Selecting the row loads the image into the preview, which must happen before a region
        ' can be added to it.
        list.Items(0).Selected = True
        Application.DoEvents()
        Dim preview = CType(GetField(form, "_preview"), ImagePreviewControl)
        Dim region As New TranslationRegion With {.Id = 1, .X = 10, .Y = 20, .Width = 200, .Height = 70}
        ' What the preview does at the end of a Shift+drag: add, select, then raise RegionAdded.
        preview.Regions.Add(region)
        Invoke(preview, "SetSelectedRegion", region)
        Invoke(form, "PreviewRegionAdded", region)
        Dim item = CType(GetField(form, "_items"), List(Of ImageWorkItem))(0)
        ' The form must store the preview's region object itself, not a copy, so that later edits
        ' reach the translation.
        Assert.Same(region, item.Translation.Regions.Single())

        CType(GetField(form, "_txtTranslated"), TextBox).Text = "새 문구"
        ' The combo box index is set from the enum value, so the restore-mode items must follow
        ' the enum's order.
        CType(GetField(form, "_cmbRestoreMode"), ComboBox).SelectedIndex = CInt(BackgroundRestoreMode.SolidColor)
        Invoke(form, "ApplyRegionEdits", Nothing, EventArgs.Empty)
        Assert.Equal("새 문구", region.TranslatedText)
        Assert.Equal(BackgroundRestoreMode.SolidColor, region.RestoreMode)
        preview.ShowTranslated()
        ' ShowTranslated must build a rendered image that includes the edited region.
        Assert.NotNull(GetField(preview, "_translatedImage"))
        form.Close()
    End Sub
End Class
