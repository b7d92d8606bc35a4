Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection

Partial Public Class ElementTagger
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a list of element and view pairs from the chosen scope, then gathers the tag presets
    ''' to apply. It creates every tag inside one transaction while a progress bar runs and Cancel
    ''' is polled. Collected error messages are shown once after commit, followed by a non-blocking
    ''' finished notice.
    ''' </summary>
    Private Sub ButtonApplyTags_Click(sender As System.Object, e As System.EventArgs) Handles ButtonApplyTags.Click

        ' Enabled before any work starts so the button can be clicked once the tagging loop begins
        ' pumping messages through DoEvents.
        CancelButton.Enabled = True
        Dim collectLinks As New FilteredElementCollector(MyDoc)
        ' These are the link instances placed in the host model. Later each open link document is
        ' matched to one of them by name prefix, which supplies the instance and transform for
        ' that link's elements.
        Dim activeLinks As IList(Of Element) = collectLinks.OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(GetType(RevitLinkInstance)).ToElements()

        Dim collectLinkTypes As New FilteredElementCollector(MyDoc)
        Dim IncludeLinks As Boolean = CheckBoxIncludeLinks.Checked

        ' The host transform is stored on every pair whose element lives in the host document.
        Dim TransformMyDoc As Transform = GetLinkTransform(MyDoc)
        ' Holds the open documents that back a link type. It is only filled when links are
        ' included, so otherwise it stays empty and every link loop below does nothing.
        Dim DocSet As New DocumentSet

        If IncludeLinks = True Then
            'validate that the revit documents are loaded
            Dim linktypes As IList(Of Element) = collectLinkTypes.OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(GetType(RevitLinkType)).ToElements()
            ' Each link type is matched to the first open document whose title begins its name. A
            ' link type with no open document of a matching title adds nothing to DocSet.
            For Each item In linktypes
                Try
                    Dim xRevitLinkType As RevitLinkType = TryCast(item, RevitLinkType)
                    For Each xDoc As Document In MyApp.Application.Documents
                        ' This is a prefix test, not equality. A document titled "A" also matches
                        ' a type named "AB", and the first such document in the application's list
                        ' wins.
                        If xRevitLinkType.Name.StartsWith(xDoc.Title) Then
                            DocSet.Insert(xDoc)
                            Exit For
                        End If
                    Next
                Catch ex As System.Exception
                    Dim S As String = ""

                End Try
            Next
        End If

        'Store tag Pairs in a simple structure for faster iteration
        Dim ElemViewPairs As New List(Of ElementViewPair)

        ' Scope is the whole active view. Host elements come from a collector restricted to that
        ' view, so only elements the view shows are paired with it.
        If RadioButtonAllInView.Checked = True And RadioButtonAllElements.Checked Then
            Dim CollAllInView As New FilteredElementCollector(MyDoc, MyDoc.ActiveView.Id)
            Dim allcategories As ICollection(Of Element) = CollAllInView.WhereElementIsNotElementType().ToElements()
            Dim AllView As View = MyUIDoc.Document.ActiveView

            For Each Elem As Element In allcategories
                Dim xElementViewPair As New ElementViewPair
                xElementViewPair.Elem = Elem
                xElementViewPair.View = AllView
                xElementViewPair.MyDocTransform = TransformMyDoc
                ElemViewPairs.Add(xElementViewPair)
            Next

            ' Linked elements are taken from the whole link document, limited to view-independent
            ' non-type elements, and not filtered by what the host view shows. All of them are
            ' paired with the active view.
            If IncludeLinks = True Then
                For Each LinkDoc As Document In DocSet
                    Dim CollectorAll As FilteredElementCollector = New FilteredElementCollector(LinkDoc)
                    Dim AllList As ICollection(Of Element) = CollectorAll.WhereElementIsNotElementType().WhereElementIsViewIndependent().ToElements()

                    Dim AllTransform As Transform = Nothing
                    Dim AllLinkElement As RevitLinkInstance = Nothing
                    ' The first link instance whose name starts with the link document's title
                    ' supplies both the instance and the transform. If none matches, both stay
                    ' Nothing and the pairs are still added without a link instance.
                    For Each LinkItem In activeLinks
                        Try
                            Dim LinkInstance As RevitLinkInstance = TryCast(LinkItem, RevitLinkInstance)
                            If LinkInstance IsNot Nothing Then
                                If LinkInstance.Name.StartsWith(LinkDoc.Title) Then
                                    AllLinkElement = LinkInstance
                                    AllTransform = GetLinkTransform(LinkDoc)
                                    Exit For
                                End If
                            End If
                        Catch ex As System.Exception

                        End Try
                    Next

                    For Each Elem As Element In AllList
                        Dim xElementViewPair As New ElementViewPair
                        xElementViewPair.Elem = Elem
                        xElementViewPair.View = AllView
                        ' Linked pairs carry the link's transform in MyDocTransform instead of the
                        ' host transform.
                        xElementViewPair.MyDocTransform = AllTransform
                        xElementViewPair.LinkInstance = AllLinkElement
                        ElemViewPairs.Add(xElementViewPair)
                    Next
                Next
            End If
        ElseIf RadioButtonSelectMultipleViews.Checked = True And RadioButtonAllElements.Checked = True Then
            ' Scope is several chosen views with all their elements. The names of every
            ' non-template view are offered in a selector dialog.
            Dim TempViewNames As New List(Of String)
            Dim TempCollector As New FilteredElementCollector(MyDoc)
            Dim filter As New ElementCategoryFilter(BuiltInCategory.OST_Views)
            Dim TempList = TempCollector.WherePasses(filter).ToElements()

            For Each TempElem As Element In TempList
                If TypeOf TempElem Is View Then
                    Dim V As View = TryCast(TempElem, View)
                    If V.IsTemplate = False Then
                        TempViewNames.Add(V.Name)
                    End If
                End If
            Next
            'Show a form to then select the ViewTemplates
            Dim VTSF As New ViewTemplateSelectorForm
            VTSF.ViewTemplateListBox.Items.Clear()
            VTSF.ViewTemplateListBox.Items.AddRange(TempViewNames.ToArray)
            VTSF.ShowDialog()
            ' Cancelling the dialog jumps straight to the end label, so no transaction is started
            ' and no tag is created.
            If VTSF.StatusCancel Then GoTo ExitCleanup
            Dim FinalViewTemplateList As New List(Of String)
            FinalViewTemplateList = VTSF.FinalListOfSelectedValues

            'Now figure out which views correspond to the selected View Templates

            For Each ViewName As String In FinalViewTemplateList

                ' Each chosen name is resolved to the first non-template view with exactly that
                ' name. If two views share a name, only the first is used. A name with no match is
                ' skipped.
                Dim AllView As View = Nothing
                For Each TempElem As Element In TempList
                    If TypeOf TempElem Is View Then
                        Dim V As View = TryCast(TempElem, View)
                        If V.IsTemplate = False Then
                            If ViewName = V.Name Then
                                AllView = V
                                Exit For
                            End If
                        End If
                    End If
                Next
                If AllView IsNot Nothing Then
                    ' Host elements shown in this particular view, each paired with it.
                    Dim CollAllInView As New FilteredElementCollector(MyDoc, AllView.Id)
                    Dim allcategories As ICollection(Of Element) = CollAllInView.WhereElementIsNotElementType().ToElements()

                    For Each Elem As Element In allcategories
                        Dim xElementViewPair As New ElementViewPair
                        xElementViewPair.Elem = Elem
                        xElementViewPair.View = AllView
                        xElementViewPair.MyDocTransform = TransformMyDoc
                        ElemViewPairs.Add(xElementViewPair)
                    Next

                    'Process Linked Models
                    If IncludeLinks = True Then
                        ' Runs the same link lookup as the single-view branch, repeated for every
                        ' chosen view. As a result, each linked element is paired once per view.
                        For Each LinkDoc As Document In DocSet
                            Dim CollectorAll As FilteredElementCollector = New FilteredElementCollector(LinkDoc)
                            Dim AllList As ICollection(Of Element) = CollectorAll.WhereElementIsNotElementType().WhereElementIsViewIndependent().ToElements()

                            Dim AllLinkElement As RevitLinkInstance = Nothing
                            Dim AllTransform As Transform = Nothing
                            For Each LinkItem In activeLinks
                                Try
                                    Dim LinkInstance As RevitLinkInstance = TryCast(LinkItem, RevitLinkInstance)
                                    If LinkInstance IsNot Nothing Then
                                        If LinkInstance.Name.StartsWith(LinkDoc.Title) Then
                                            AllLinkElement = LinkInstance
                                            AllTransform = GetLinkTransform(LinkDoc)
                                            Exit For
                                        End If
                                    End If
                                Catch ex As System.Exception

                                End Try
                            Next

                            For Each Elem As Element In AllList
                                Dim xElementViewPair As New ElementViewPair
                                xElementViewPair.Elem = Elem
                                xElementViewPair.View = AllView
                                xElementViewPair.MyDocTransform = AllTransform
                                xElementViewPair.LinkInstance = AllLinkElement
                                ElemViewPairs.Add(xElementViewPair)
                            Next
                        Next
                    End If
                End If
            Next
            ' The count is of pairs, not distinct elements. An element that appears in three
            ' chosen views counts three times.
            LabelNumElementsSelected.Text = CStr(ElemViewPairs.Count) & " Elements in Selection"
            LabelNumElementsSelected.Refresh()
        ElseIf RadioButtonSelectMultipleViews.Checked = True And RadioButtonCurrentSelection.Checked = True Then
            ' Scope is chosen views with the current selection. The views are picked through the
            ' same dialog as above.
            Dim TempViewNames As New List(Of String)
            Dim TempCollector As New FilteredElementCollector(MyDoc)
            Dim filter As New ElementCategoryFilter(BuiltInCategory.OST_Views)
            Dim TempList = TempCollector.WherePasses(filter).ToElements()

            For Each TempElem As Element In TempList
                If TypeOf TempElem Is View Then
                    Dim V As View = TryCast(TempElem, View)
                    If V.IsTemplate = False Then
                        TempViewNames.Add(V.Name)
                    End If
                End If
            Next
            'Show a form to then select the ViewTemplates
            Dim VTSF As New ViewTemplateSelectorForm
            VTSF.ViewTemplateListBox.Items.Clear()
            VTSF.ViewTemplateListBox.Items.AddRange(TempViewNames.ToArray)
            VTSF.ShowDialog()
            If VTSF.StatusCancel Then GoTo ExitCleanup
            Dim FinalViewTemplateList As New List(Of String)
            FinalViewTemplateList = VTSF.FinalListOfSelectedValues

            'Now figure out which views correspond to the selected View Templates

            For Each ViewName As String In FinalViewTemplateList

                Dim AllView As View = Nothing
                For Each TempElem As Element In TempList
                    If TypeOf TempElem Is View Then
                        Dim V As View = TryCast(TempElem, View)
                        If V.IsTemplate = False Then
                            If ViewName = V.Name Then
                                AllView = V
                                Exit For
                            End If
                        End If
                    End If
                Next
                If AllView IsNot Nothing Then
                    ' The same selection is paired with every chosen view. Ids that no longer
                    ' resolve to an element are skipped, and selected elements are always treated
                    ' as host elements with no link instance.
                    For Each id As ElementId In MyUIDoc.Selection.GetElementIds()
                        Dim SelectedElem As Element = MyDoc.GetElement(id)
                        If SelectedElem IsNot Nothing Then
                            Dim xElementViewPair As New ElementViewPair
                            xElementViewPair.Elem = SelectedElem
                            xElementViewPair.View = AllView
                            xElementViewPair.MyDocTransform = TransformMyDoc
                            ElemViewPairs.Add(xElementViewPair)
                        End If
                    Next
                End If

            Next
            LabelNumElementsSelected.Text = CStr(ElemViewPairs.Count) & " Elements in Selection"
            LabelNumElementsSelected.Refresh()
        Else
            ' Any other combination of radio buttons ends here and tags the current selection in
            ' the active view.
            Dim CurrentView As View = MyUIDoc.Document.ActiveView
            For Each id As ElementId In MyUIDoc.Selection.GetElementIds()
                Dim SelectedElem As Element = MyDoc.GetElement(id)
                If SelectedElem IsNot Nothing Then
                    Dim xElementViewPair As New ElementViewPair
                    xElementViewPair.Elem = SelectedElem
                    xElementViewPair.View = CurrentView
                    xElementViewPair.MyDocTransform = TransformMyDoc
                    ElemViewPairs.Add(xElementViewPair)
                End If
            Next
        End If

        'Figure out which tags to apply to each element
        Dim TempTagCreationProperties As New List(Of TagCreationProperty)
        TempTagCreationProperties.Clear()

        'All Preset Selected Tag creation properties
        For Each tcp As TagCreationProperty In AllTagCreationProperties
            ' A saved preset is used only when its preset name is selected in the list and its
            ' description is checked. Both conditions must hold.
            If ListBoxPresets.SelectedItems.Contains(tcp.PresetName) = True Then
                If CheckedListBoxTags.CheckedItems.Contains(tcp.TagPresetDescription) = True Then
                    ' The tag type id is looked up again against the tag types loaded now. The
                    ' result is stored on the shared object from AllTagCreationProperties.
                    tcp.TypeID = GetTagIDFromLoadedTags(tcp)
                    TempTagCreationProperties.Add(tcp)
                End If
            End If
        Next

        'Current Selection Tag creation properties
        If CheckedListBoxTags.CheckedItems.Contains("<Current Selected Settings>") Then
            Dim tcp As New TagCreationProperty
            tcp.Category = ComboBoxCategory.Text
            tcp.FamilyType = ComboBoxTagType.Text
            tcp.HasLeader = CheckBoxLeader.Checked
            If RadioButtonAttachedEnd.Checked Then
                ' The leader type is kept as text and compared with "Attached End" in the tag
                ' loop. Any other value gives a free end.
                tcp.LeaderType = "Attached End"
            Else : tcp.LeaderType = "Free End"
            End If
            tcp.OffsetFrom = ComboBoxOffsetFrom.Text
            tcp.OffsetUnits = ComboBoxUnits.Text
            ' Offsets, factors and the base scale are copied as raw text from the text boxes, with
            ' no conversion done here.
            tcp.OffsetX = TextBoxOffsetX.Text
            tcp.OffsetXOperand = ComboBoxOffsetXOperation.Text
            tcp.OffsetXParameter = TextBoxOffsetXParameter.Text
            tcp.XFactor = TextBoxFactorX.Text
            tcp.OffsetY = TextBoxOffsetY.Text
            tcp.OffsetYOperand = ComboBoxOffsetYOperation.Text
            tcp.OffsetYParameter = TextBoxOffsetYParameter.Text
            tcp.Yfactor = TextBoxFactorY.Text
            tcp.Orientation = ComboBoxOrientation.Text
            tcp.RelativeToRotation = CheckBoxRelativeRotation.Checked
            tcp.OnlyTagIf = CheckBoxOnlyTagIf.Checked
            tcp.Param1 = TextBoxParam1.Text
            tcp.Param1Operator = ComboBoxCompareOperator1.Text
            tcp.CompareValue1 = TextBoxValueToCheck1.Text
            tcp.Param2 = TextBoxParam2.Text
            tcp.Param2Operator = ComboBoxCompareOperator2.Text
            tcp.CompareValue2 = TextBoxValueToCheck2.Text
            tcp.Rotation180DegreeLimit = CheckBox180degreeLimit.Checked
            tcp.RotationSameSideLimit = CheckBoxSameSideLimit.Checked
            tcp.ParametersAreDistanceType = CheckBoxParametersAreDistanceType.Checked
            tcp.UseScaleFactor = CheckBoxScale.Checked
            tcp.BaseScaleFactor = TextBoxBaseScale.Text
            tcp.UseORforParams = RadioButtonOR.Checked
            ' The lookup reads only Category and FamilyType, which are already set. That is why it
            ' can run before the Param3 and Param4 fields are filled.
            tcp.TypeID = GetTagIDFromLoadedTags(tcp)
            tcp.Param3 = TextBoxParam3.Text
            tcp.Param3Operator = ComboBoxCompareOperator3.Text
            tcp.CompareValue3 = TextBoxValueToCheck3.Text
            tcp.Param4 = TextBoxParam4.Text
            tcp.Param4Operator = ComboBoxCompareOperator4.Text
            tcp.CompareValue4 = TextBoxValueToCheck4.Text
            TempTagCreationProperties.Add(tcp)
        End If

        ' One transaction covers every tag, so all tags created in the loop are committed together
        ' at the end.
        Dim t As New Transaction(MyDoc, "Element Tagger")
        Dim ErrorList As New List(Of String)
        ErrorList.Clear()

        ' Each distinct view among the pairs is made active once; the list temp2 skips repeats.
        ' The original active view is then restored. All of this happens before the transaction
        ' starts.
        If RadioButtonSelectMultipleViews.Checked Then
            Dim temp2 As New List(Of View)
            Dim ActiveView As View = MyUIDoc.Document.ActiveView
            For Each evp As ElementViewPair In ElemViewPairs
                If temp2.Contains(evp.View) = False Then
                    temp2.Add(evp.View)
                    MyUIDoc.ActiveView = evp.View
                End If
            Next
            MyUIDoc.ActiveView = ActiveView

        End If


        t.Start()
        ' The maximum equals the pair count, so Counter reaches exactly the maximum on the last
        ' pair.
        ProgressBar1.Maximum = ElemViewPairs.Count
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        CancelButton.Visible = True
        HasCancelled = False
        Refresh()

        Dim Counter As Integer = 0
        ListOfPurgedElements.Clear()
        'Iterate through each element
        For Each evpair As ElementViewPair In ElemViewPairs
            Counter += 1
            ProgressBar1.Value = Counter
            ' The bar is repainted and DoEvents called only on every fifth pair, for example pairs
            ' 5, 10 and 15. A Cancel click is processed only at those points, so cancellation
            ' takes effect within about five pairs.
            If Counter Mod 5 = 0 Then
                ProgressBar1.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' Cancel only leaves the loop. Tags already created stay, because execution still
            ' reaches the commit below.
            If HasCancelled Then
                MsgBox("User Cancelled.", MsgBoxStyle.OkOnly, "User Cancelled")
                HasCancelled = False
                ProgressBar1.Visible = False
                CancelButton.Visible = False
                ProgressBar1.Value = 0
                Refresh()
                Exit For
            End If

            'For each type check the applied element
            For Each xTagCreationProperty In TempTagCreationProperties
                Dim xTypeID As ElementId = xTagCreationProperty.TypeID
                If xTypeID IsNot Nothing Then
                    If CheckIfElementShouldBeTagged(evpair, xTagCreationProperty, xTypeID) = True Then

                        Dim xPoint As XYZ = GetPointForTagInsertion(evpair, xTagCreationProperty)
                        ' A missing insertion point skips only this preset for this element.
                        If xPoint Is Nothing Then
                            Continue For
                        End If

                        Dim xOrientation As TagOrientation
                        ' Any orientation text other than "Vertical" gives a horizontal tag.
                        If xTagCreationProperty.Orientation = "Vertical" Then : xOrientation = TagOrientation.Vertical
                        Else : xOrientation = TagOrientation.Horizontal
                        End If

                        Dim step0 As String = "0"

                        Try
                            Dim temp As Element = MyDoc.GetElement(xTypeID)
                            ' For a linked pair, the reference is converted into a link reference
                            ' through the matched instance, so a tag in the host view can point at
                            ' the linked element.
                            Dim xRef As New Reference(evpair.Elem)
                            If evpair.LinkInstance IsNot Nothing Then
                                xRef = xRef.CreateLinkReference(evpair.LinkInstance)
                            End If
                            ' The tag is created by category (a multi-category type: as a
                            ' multi-category tag) without a leader. Its type is changed and leader
                            ' settings are applied afterwards.
                            Dim xTag As IndependentTag = IndependentTag.Create(MyDoc, evpair.View.Id, xRef, False, If(temp.Category.Name = "Multi-Category Tags", TagMode.TM_ADDBY_MULTICATEGORY, TagMode.TM_ADDBY_CATEGORY), xOrientation, xPoint)

                            step0 = "1"
                            ' If the preset's type cannot be applied to the tag, the tag just
                            ' created is deleted so no default-type tag is left. The loop then
                            ' moves on to the next preset.
                            If xTag.IsValidType(xTypeID) Then
                                xTag.ChangeTypeId(xTypeID)
                            Else : MyDoc.Delete(xTag.Id)
                                Continue For
                            End If

                            step0 = "2"
                            xTag.HasLeader = xTagCreationProperty.HasLeader
                            step0 = "3"
                            If Not xTagCreationProperty.HasLeader Then
                                ' A tag without a leader has no leader end to set.
                            ElseIf xTagCreationProperty.LeaderType = "Attached End" Then
                                xTag.LeaderEndCondition = LeaderEndCondition.Attached
                            Else : xTag.LeaderEndCondition = LeaderEndCondition.Free
                            End If
                        Catch ex As System.Exception
                            ' Errors are deduplicated by message text, so a failure repeated on
                            ' many elements is reported once.
                            If ErrorList.Contains(ex.Message) = False Then
                                ErrorList.Add(ex.Message)
                            End If
                        End Try

                    End If
                End If

            Next

        Next
        CancelButton.Visible = False
        ProgressBar1.Visible = False
        ProgressBar1.Value = 0
        ' Reached both after a full run and after a cancel, so it keeps every tag created so far.
        t.Commit()
        If ErrorList.Count > 0 Then
            Dim tempstring As String
            ' Joins the collected messages with one message per line.
            For Each Er In ErrorList
                tempstring = tempstring & Er & vbNewLine
            Next
            MsgBox("One or more elements generated the following error(s)" & vbNewLine & vbNewLine & tempstring, MsgBoxStyle.OkOnly, "Tag Creation Errors")
        End If
        ' The notice is shown modelessly with Show rather than ShowDialog, so the method returns
        ' without waiting for it to close.
        Dim FinishedCreatingTagForm As New ModelessMessage("Finished Creating Tags." & vbNewLine & vbNewLine & "Note: This message can be ignored and will automatically close.", "Finished Creating Tags", 0.75, 3)
        FinishedCreatingTagForm.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Try
            ' Places the notice in the bottom-right corner of the working area of its screen. If
            ' that lookup throws, the form keeps its default location.
            Dim workingArea As System.Drawing.Rectangle = System.Windows.Forms.Screen.GetWorkingArea(FinishedCreatingTagForm)
            FinishedCreatingTagForm.Location = New System.Drawing.Point(workingArea.Right - FinishedCreatingTagForm.Size.Width, workingArea.Bottom - FinishedCreatingTagForm.Size.Height)
        Catch ex As System.Exception
            Dim tempstr As String = ex.Message
        End Try
        FinishedCreatingTagForm.Show()

' Target of both view-dialog cancellations. Jumps to this label skip the transaction, the progress
' display and both message boxes.
ExitCleanup:

    End Sub

    ''' <summary>
    ''' Turns a preset's category and family type text into a loaded tag type id. The category text
    ''' is resolved to a Category, then the FamilySymbols of that category are collected, and the
    ''' first whose "[Family]Type" string equals FamilyType is returned. The result is Nothing when
    ''' the category is unknown or no type matches, and the tag loop then skips that preset.
    ''' </summary>
    Private Function GetTagIDFromLoadedTags(CurrentTagCreationProperty As TagCreationProperty) As ElementId
        'Find the matching TagID for the Element
        ' Get the CategoryId for this element
        ' Get a list of loaded tag families and types for this category
        Dim xCategory As Category = GetCategoryFromString(CurrentTagCreationProperty.Category)

        ' An unresolved category ends the search before any collector is built.
        If xCategory Is Nothing Then Return Nothing

        Dim filter As New ElementCategoryFilter(xCategory.Id)
        Dim filter2 As New ElementClassFilter(GetType(FamilySymbol))
        ' Both filters must pass, so only family types in the tag's category are scanned, not
        ' instances or types of other classes.
        Dim LogicalAndFilter As New LogicalAndFilter(filter, filter2)

        Dim collector As New FilteredElementCollector(MyDoc)
        Dim List As ICollection(Of Element) = collector.WherePasses(LogicalAndFilter).ToElements()

        Dim i As Integer = 0

        For Each tempelem As Element In List
            Try
                Dim et As ElementType = TryCast(tempelem, ElementType)
                If et IsNot Nothing Then

                    ' The string is built from the family name in brackets followed by the type
                    ' name. For example, family "Door Tag" with type "Standard" gives "[Door
                    ' Tag]Standard", which must match the preset's text exactly.
                    If CurrentTagCreationProperty.FamilyType = "[" & et.FamilyName & "]" & et.Name Then
                        Return tempelem.Id
                    End If
                End If

            Catch ex As System.Exception
                ' An error on one type is shown in a message box and the search goes on with the
                ' next type.
                MsgBox("Error 2f:  " & ex.Message.ToString)
            End Try
        Next
    End Function

End Class
