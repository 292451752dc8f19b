' Turns the open part into a separate print copy that has modelled threads, then saves it as an
' IPT and an STL. Execute freezes the single solid body into a new part and compares its volume
' and bounds with the source. It then loops over the settings dialog until the user cancels or
' starts generation. After that it models every validated thread inside one transaction, marks the
' copy, saves it, and exports the STL. The variables declared at the start of Execute are shared
' with the Catch and Finally blocks, which use them to undo, restore or report only what had
' already happened.
Imports Inventor

Partial Public Module ThreadEngine
    Public Sub Execute(app As Inventor.Application)
        EnsureGenerationLicense()
        If app Is Nothing Then Throw New ArgumentNullException(NameOf(app))
        Dim sourcePart As PartDocument = Nothing
        Dim outputPart As PartDocument = Nothing
        Dim tr As Transaction = Nothing
        Dim wait As WorkProgress = Nothing
        Dim folder As String = ""
        Dim stage As String = "Start"
        ' One diagnostic log is built up through the whole run; SaveLog, the error path and the
        ' final block all add to it.
        Dim log As New System.Text.StringBuilder()
        ' These flags record progress and decide the cleanup: saved keeps the copy open after a
        ' failure, stlVerified picks the final log line, and ui means interaction must be turned
        ' back on.
        Dim saved As Boolean = False
        Dim stlVerified As Boolean = False
        Dim ui As Boolean = False
        Dim uiWas As Boolean = False
        ' Parent window for every dialog and message box, built from the Inventor main frame
        ' handle.
        Dim owner As New InventorWindow(app.MainFrameHWND)
        Dim stlTemp As String = ""
        Dim ipt As String = ""
        Dim stl As String = ""
        Dim threadCount As Integer = 0
        ' Set only by dialog choice 4, so the verified STL is handed to the slicer after the
        ' result is saved.
        Dim liveSlicerSession As Boolean = False

        Try
            Need(app.ActiveDocument IsNot Nothing, "Open an IPT first.")
            Need(app.ActiveDocument.DocumentType = Inventor.DocumentTypeEnum.kPartDocumentObject, "Open the part directly as an IPT.")
            Need(app.SoftwareVersion.Major = 30, "This rule requires Inventor 2026.")
            sourcePart = TryCast(app.ActiveDocument, PartDocument)
            ' The marker attribute set is written into finished copies further down, so a copy
            ' opened again is refused here rather than converted twice.
            Need(Not sourcePart.AttributeSets.NameIsUsed("LA_3D_THREAD_CONVERTED"), "This print copy has already been converted. Start from the original.")

            Dim partName = System.IO.Path.GetFileNameWithoutExtension(sourcePart.DisplayName)
            ' Every character that is invalid in a file name becomes an underscore. The name is
            ' cut to 48 characters and falls back to a fixed word if nothing printable is left.
            For Each ch In System.IO.Path.GetInvalidFileNameChars() : partName = partName.Replace(ch, "_"c) : Next
            If partName.Length > 48 Then partName = partName.Substring(0, 48)
            If String.IsNullOrWhiteSpace(partName) Then partName = "Bauteil"
            ' The timestamp includes milliseconds, so two runs on the same part get different
            ' output folders.
            Dim ts = Date.Now.ToString("yyyyMMdd_HHmmss_fff")
            Dim outputRoot = PrepareOutputRoot(LoadOutputRoot(), owner)
            folder = System.IO.Path.Combine(outputRoot, partName & "_" & ts)
            System.IO.Directory.CreateDirectory(folder)
            log.AppendLine("3D-Gewinde v0.20 – independent print copy")
            log.AppendLine("Build v0.20: direct workflow and persistent output/slicer settings; thread geometry remains unchanged.")
            log.AppendLine("Quelle: " & sourcePart.FullFileName)
            log.AppendLine("Quelle ungespeichert geändert: " & sourcePart.Dirty.ToString())

            ' Capture the thread data from the source part.
            Dim errors As New List(Of String)()
            stage = "Capture thread data from the displayed body"
            Dim specs = CaptureSource(sourcePart, errors, log)

            ' Create a completely independent print copy from the frozen body.
            stage = "Open independent print copy"
            Dim inputDef = sourcePart.ComponentDefinition
            Need(inputDef.SurfaceBodies.Count = 1 AndAlso inputDef.SurfaceBodies.Item(1).IsSolid,
                 "Exactly one solid body is required.")
            ' The body is copied as a transient B-Rep, so the new document holds a frozen snapshot
            ' with no link back to the source part or its features.
            Dim sourceBody = app.TransientBRep.Copy(inputDef.SurfaceBodies.Item(1))
            CheckBasicBody(sourceBody, "Eingefrorener Ausgangskörper")
            log.AppendLine("KÖRPERPRÜFUNG: Transiente Kopie über IsSolid/Volumen/Abmessungen geprüft; IsEntityValid erst auf dem dokumentgebundenen Körper.")
            ' Volume and range box are taken from the snapshot before the new document exists;
            ' they are the reference values for the copy checks below.
            Dim sourceVolume = sourceBody.Volume(0.000001)
            Dim sourceBox = sourceBody.PreciseRangeBox
            Dim template = app.FileManager.GetTemplateFile(
                DocumentTypeEnum.kPartDocumentObject,
                SystemOfMeasureEnum.kEnglishSystemOfMeasure,
                DraftingStandardEnum.kANSI_DraftingStandard,
                System.Reflection.Missing.Value)
            outputPart = TryCast(app.Documents.Add(
                DocumentTypeEnum.kPartDocumentObject, template, True), PartDocument)
            ' The template is fetched in English and ANSI units, then switched to millimetres. It
            ' must be empty so that the later Item(1) is the copied body.
            Need(outputPart.ComponentDefinition.SurfaceBodies.Count = 0,
                 "The default template already contains a body. Select an empty part template.")
            outputPart.UnitsOfMeasure.LengthUnits = UnitsTypeEnum.kMillimeterLengthUnits
            outputPart.DisplayName = "Print copy – " & partName
            outputPart.ComponentDefinition.Features.NonParametricBaseFeatures.Add(
                sourceBody).Name = "LA3D_Ausgangskoerper"
            Need(outputPart.Update2(False), "The body copy could not be calculated.")
            Dim copiedBody = outputPart.ComponentDefinition.SurfaceBodies.Item(1)
            CheckPersistentBody(copiedBody, log, "Neue Druckkopie")
            ' The volume tolerance is relative with a small floor. A 10 cm³ body may differ by
            ' 0.0001 cm³, and for very small bodies the 1e-8 floor applies.
            Need(Math.Abs(copiedBody.Volume(0.000001) - sourceVolume) <=
                 Math.Max(0.00000001, sourceVolume * 0.00001),
                 "The copy volume differs from the frozen original body.")
            CheckSameBox(sourceBox, copiedBody.PreciseRangeBox)
            outputPart.Activate()
            app.ActiveView.Fit(True)
            app.ActiveView.Update()
            SaveLog(folder, log, "Druckkopie geöffnet; noch keine Gewinde erzeugt.")

            ' Start values for the dialog. They are passed into SetupDialog on each round and then
            ' used for validation and the marker.
            Dim clearance = 0.15
            Dim coveringOption = True
            Dim shallowOption = True
            Dim completeProfileOption = True
            Dim selectedIndex = -1
            ' The loop runs until one of the two exit choices is made. Choices 2 and 3 change
            ' specs and then show the dialog again; any other value also redisplays it.
            Do
                stage = "Settings and mapping"
                Dim choice As Integer = SetupDialog(app, outputPart, specs, errors, folder, outputRoot, clearance,
                                         coveringOption, shallowOption,
                                         completeProfileOption, selectedIndex, log, owner)
                If choice = 0 Then
                    log.AppendLine("Abgebrochen vor der Erzeugung.")
                    ' Closing with the skip-save flag throws away the unsaved copy and hands focus
                    ' back to the source part.
                    outputPart.Close(True)
                    outputPart = Nothing
                    sourcePart.Activate()
                    Return
                ElseIf choice = 2 Then
                    Try
                        Need(selectedIndex >= 0 AndAlso selectedIndex < specs.Count, "Select a table row.")
                        Dim spec = specs(selectedIndex)
                        Need(spec.SelectedForConversion,
                             "This thread is deselected. Select it before mapping.")
                        ' Save the detected mapping before the manual pick. If a manual face does
                        ' not belong to this thread, the original auto-mapping remains intact.
                        Dim previousJobs As New List(Of ThreadJob)(spec.Jobs)
                        ' Detected jobs are replaced only when the detector already found at least
                        ' the expected count. For example, with 2 expected and 2 found, the list
                        ' is cleared first; with 1 of 2 found, the manual pick is added to it.
                        Dim replaceDetectedJobs =
                            spec.ExpectedCount > 0 AndAlso spec.Jobs.Count >= spec.ExpectedCount
                        If replaceDetectedJobs Then
                            spec.Jobs.Clear()
                        End If
                        Try
                            AssignManually(app, outputPart, spec, owner, log)
                            ' A manual pick that adds no job, or one that throws, puts back the
                            ' saved list. The exception is then rethrown so the outer handler can
                            ' show it as a warning.
                            If replaceDetectedJobs AndAlso spec.Jobs.Count = 0 Then
                                spec.Jobs = previousJobs
                            End If
                        Catch ex As Exception
                            If replaceDetectedJobs Then
                                spec.Jobs = previousJobs
                            End If
                            Throw
                        End Try
                    Catch ex As Exception
                        LaMessageBox.Show(owner, ex.Message, "Mapping", MessageBoxButtons.OK,
                                        MessageBoxIcon.Warning)
                    End Try
                ElseIf choice = 3 Then
                    ' A new manual spec expects exactly one location. It joins specs only if the
                    ' pick really produced a job, so an aborted pick leaves the table unchanged.
                    Dim spec As New ThreadSpec With {
                        .Name = "Manuell " & (specs.Count + 1).ToString(),
                        .Supported = True,
                        .ManualSpec = True,
                        .ExpectedCount = 1
                    }
                    Try
                        AssignManually(app, outputPart, spec, owner, log)
                        If spec.Jobs.Count > 0 Then specs.Add(spec)
                    Catch ex As Exception
                        LaMessageBox.Show(owner, ex.Message, "Manual thread", MessageBoxButtons.OK,
                                        MessageBoxIcon.Warning)
                    End Try
                ElseIf choice = 4 Then
                    liveSlicerSession = True
                    Exit Do
                ElseIf choice = 1 Then
                    Exit Do
                End If
            Loop

            stage = "Verify license before generation"
            ' The license is checked a second time after the dialog loop, right before any
            ' geometry in the copy is changed.
            EnsureGenerationLicense()
            ' This rebuilds the same folder path from outputRoot and ts; CreateDirectory leaves an
            ' existing folder as it is.
            folder = System.IO.Path.Combine(outputRoot, partName & "_" & ts)
            System.IO.Directory.CreateDirectory(folder)
            log.AppendLine("DURCHGEHEND: " & coveringOption.ToString() & "; nur automatische Vollgewinde werden erweitert.")
            log.AppendLine("VOLLES PROFIL: " & completeProfileOption.ToString() & "; Materialergänzung ausschließlich in der Druckkopie.")
            log.AppendLine("FLACHES DRUCKPROFIL ZUGELASSEN: " & shallowOption.ToString())
            For Each spec In specs
                log.AppendLine("AUSWAHL " & spec.Name & " | " & If(spec.SelectedForConversion, "Generate", "Nicht erzeugen; Ausgangsgeometrie bleibt erhalten"))
            Next
            ' Only the jobs returned here are modelled, and their number is also the count shown
            ' in the result dialog.
            Dim jobs = ValidateJobs(outputPart, specs, clearance, coveringOption, shallowOption, completeProfileOption)
            threadCount = jobs.Count
            log.AppendLine("BESTÄTIGT: " & jobs.Count.ToString() & " Gewindestellen; innen + / außen - " & Fmt(clearance) & " mm am Durchmesser.")
            For Each job In jobs
                ' Inventor lengths are in centimetres, so ×10 gives millimetres and radius ×20
                ' gives a diameter in millimetres. For example, MajorRadius 0.4 becomes a target
                ' diameter of 8 mm.
                log.AppendLine(job.Name & " | " & job.Designation & " | " & job.Assignment & " | Innen=" & job.Internal.ToString() & " | Rechts=" & job.RightHand.ToString() & " | Länge=" & Fmt(job.Length * 10.0) & " mm | Ziel-Außen-Ø=" & Fmt(job.MajorRadius * 20.0) & " mm | Ziel-Kern-Ø=" & Fmt(job.MinorRadius * 20.0) & " mm | Radiale Profiltiefe=" & Fmt((job.MajorRadius - job.MinorRadius) * 10.0) & " mm | Flaches Druckprofil=" & job.ShallowProfile.ToString() & " | Kernaufbau=" & job.NeedsCoreFill.ToString() & " | Glatter Spitzenanteil=" & Fmt(CrestFlatFraction(job) * 100.0) & " %")
            Next

            ipt = System.IO.Path.Combine(folder, partName & "_3D_Threads.ipt")
            stl = System.IO.Path.Combine(folder, partName & "_3D_Threads_mm.stl")
            ' The STL is first written under a temporary name and only renamed after it has been
            ' verified. A file with the final name therefore always means a verified export.
            stlTemp = System.IO.Path.Combine(folder, partName & "_EXPORT_LAEUFT.stl")
            ' The previous interaction state is stored so that both the error path and Finally can
            ' put it back, not simply switch interaction on.
            uiWas = app.UserInterfaceManager.UserInteractionDisabled
            app.UserInterfaceManager.UserInteractionDisabled = True
            ui = True
            ' The progress bar has one step per thread, plus steps for saving and the STL export,
            ' plus one spare.
            wait = New WorkProgress(jobs.Count + 3)
            wait.Show(owner)
            ' All thread modelling runs in one transaction, so a failure or cancel can roll the
            ' copy back as a whole.
            tr = app.TransactionManager.StartTransaction(outputPart, "Echte 3D-Gewinde")

            For i = 0 To jobs.Count - 1
                stage = "Thread " & (i + 1).ToString() & "/" & jobs.Count.ToString() & ": " & jobs(i).Name
                wait.StepTo(i, stage)
                ' Cancelling is checked before each thread, so a thread that has started is always
                ' finished before the cancel takes effect.
                If wait.CancelRequested Then Throw New OperationCanceledException("Cancelled by the user.")
                SaveLog(folder, log, stage)
                ModelThread(app, outputPart, jobs(i), i + 1, log)
                log.AppendLine("OK: " & stage & " | Drehrichtung geometrisch geprüft")
            Next

            Need(outputPart.Update2(False), "The final model could not be updated.")
            CheckPersistentBody(outputPart.ComponentDefinition.SurfaceBodies.Item(1), log, "Endmodell")

            ' The marker is written inside the transaction, so it is rolled back together with the
            ' threads if the run fails before End.
            Dim marker = outputPart.AttributeSets.Add("LA_3D_THREAD_CONVERTED", False)
            marker.Add("SourceIPT", ValueTypeEnum.kStringType, sourcePart.FullFileName)
            marker.Add("DiameterClearanceMM", ValueTypeEnum.kDoubleType, clearance)
            marker.Add("Version", ValueTypeEnum.kStringType, "0.20")
            marker.Add("CompleteThreadProfile", ValueTypeEnum.kStringType, completeProfileOption.ToString())
            marker.Add("CoreFillCount", ValueTypeEnum.kIntegerType, jobs.FindAll(Function(j) j.NeedsCoreFill).Count)
            marker.Add("ShallowPrintProfileAllowed", ValueTypeEnum.kStringType, shallowOption.ToString())
            marker.Add("ShallowPrintProfileCount", ValueTypeEnum.kIntegerType, jobs.FindAll(Function(j) j.ShallowProfile).Count)
            ' The transaction is ended and then cleared. After this point the Catch block no
            ' longer aborts it, because the model is committed.
            tr.End()
            tr = Nothing
            stage = "Save IPT"
            wait.StepTo(jobs.Count, stage)
            If wait.CancelRequested Then Throw New OperationCanceledException("Cancelled by the user before saving.")
            ' saved is set only after SaveAs returns. A later STL failure therefore keeps the IPT
            ' open, while an earlier failure closes the copy.
            outputPart.SaveAs(ipt, False)
            saved = True
            outputPart.DisplayName = System.IO.Path.GetFileName(ipt)
            stage = "Export STL and verify millimetres"
            wait.StepTo(jobs.Count + 1, stage)
            ExportAndVerifySTL(app, outputPart, stlTemp, log)
            ' The temporary file gets its final name only after ExportAndVerifySTL has passed.
            System.IO.File.Move(stlTemp, stl)
            stlVerified = True
            log.AppendLine("ERZEUGT: IPT + STL. Physischer Drucktest steht aus.")
            SaveLog(folder, log, "Erzeugung und Export abgeschlossen.")

            wait.Close()
            wait = Nothing
            ' UI and progress are restored here, before the slicer or result dialog opens, so the
            ' user can work in those windows.
            app.UserInterfaceManager.UserInteractionDisabled = uiWas
            ui = False
            app.ActiveView.Fit(True)
            If liveSlicerSession Then
                OpenCurrentStlInSlicer(stl, owner)
            End If
            ResultDialog("Print copy created", folder,
                         jobs.Count.ToString() & " thread locations created. The new IPT remains open." & ControlChars.CrLf &
                         "STL: high resolution; coordinates verified in millimetres." & ControlChars.CrLf &
                         If(Not jobs.Exists(Function(j) j.ShallowProfile), "", "Shallow print profiles: " & jobs.FindAll(Function(j) j.ShallowProfile).Count.ToString() & ". Reduced flank height; ISO fit has not been verified." & ControlChars.CrLf) &
                         "Before the final print, test a short mating sample.",
                         log, owner, ipt, stl, threadCount)
        Catch ex As Exception
            ' The stage text names the step that was running when the exception was raised.
            log.AppendLine("FEHLER bei " & stage & ControlChars.CrLf & ex.ToString())
            If tr IsNot Nothing Then
                Try
                    ' Aborting rolls back the modelling. A failure during the rollback is only
                    ' logged, so the remaining cleanup still runs.
                    tr.Abort()
                Catch ex2 As Exception
                    log.AppendLine("Rücknahme fehlgeschlagen: " & ex2.Message)
                End Try
            End If
            If wait IsNot Nothing Then wait.Close()
            If ui Then
                app.UserInterfaceManager.UserInteractionDisabled = uiWas
                ui = False
            End If
            ' A partly written temporary STL is deleted. If deleting fails, its path is written to
            ' the log.
            If stlTemp <> "" AndAlso System.IO.File.Exists(stlTemp) Then
                Try
                    System.IO.File.Delete(stlTemp)
                Catch ex2 As Exception
                    log.AppendLine("Temporären STL-Export manuell löschen: " & stlTemp)
                End Try
            End If
            ' An unsaved copy is closed without saving and the source is activated again. A saved
            ' copy stays open so the user can export it by hand.
            If Not saved AndAlso outputPart IsNot Nothing Then
                Try
                    outputPart.Close(True)
                    outputPart = Nothing
                    If sourcePart IsNot Nothing Then sourcePart.Activate()
                Catch ex2 As Exception
                    log.AppendLine(ex2.Message)
                End Try
            End If
            SaveLog(folder, log, "Abbruch: " & stage)
            ResultDialog(If(saved, "IPT saved – STL failed", "Generation cancelled"),
                         folder,
                         "Step: " & stage & ControlChars.CrLf & ex.Message &
                         If(saved, ControlChars.CrLf & "The generated IPT remains open. STL can also be exported using Save As > STL.", ""),
                         log, owner, ipt, stl, threadCount)
        Finally
            ' Runs on every exit, including the Return in the cancel branch, and turns interaction
            ' back on only if it is still disabled.
            If ui Then app.UserInterfaceManager.UserInteractionDisabled = uiWas
            app.StatusBarText = ""
            If wait IsNot Nothing Then wait.Dispose()
            ' The last log line depends on how far the run got: IPT and verified STL, IPT only, or
            ' nothing finished.
            SaveLog(folder, log, If(stlVerified, "IPT und STL vollständig gespeichert.",
                                    If(saved, "IPT gespeichert, STL nicht bestätigt.", "Kein fertiges Modell gespeichert.")))
        End Try
    End Sub

    ''' <summary>
    ''' Adds a timestamped stage line to the log and makes sure the output folder exists. A folder
    ''' error is written into the log instead of being raised.
    ''' </summary>
    Private Sub SaveLog(folder As String, log As System.Text.StringBuilder, stage As String)
        log.AppendLine(Date.Now.ToString("HH:mm:ss") & " " & stage)
        If Not String.IsNullOrEmpty(folder) Then
            Try
                System.IO.Directory.CreateDirectory(folder)
            Catch ex As Exception
                log.AppendLine("Diagnose nicht speicherbar: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Both range-box corners must match within 1e-5 cm, which is 0.1 µm. This catches a copy that
    ''' has been shifted or resized even when its volume matches.
    ''' </summary>
    Private Sub CheckSameBox(a As Box, b As Box)
        Need(a.MinPoint.DistanceTo(b.MinPoint) < 0.00001 AndAlso
             a.MaxPoint.DistanceTo(b.MaxPoint) < 0.00001,
             "The body copy position or dimensions differ.")
    End Sub
End Module
