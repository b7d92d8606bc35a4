#Region "Imports"
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports System.Text.RegularExpressions
Imports System.DirectoryServices.AccountManagement
Imports System.Windows.Forms.DialogResult
#End Region

Partial Public Class ElementTagger
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Persists between calls; an element in a view (its pair) in this list skips every later
    ''' deletion block in that view, including pairs added only because no tags were found on them.
    ''' </summary>
    Private ListOfPurgedElements As New List(Of ElementViewPair)

#Disable Warning BC41999
#Region "Form Events"

#End Region

#Region "Functions"

    ''' <summary>
    ''' Returns True when the tag should be added. Any exception inside, including one thrown by
    ''' PassCheck or by a delete, is caught and becomes False.
    ''' </summary>
    Private Function CheckIfElementShouldBeTagged(ByVal CurrentElementViewPair As ElementViewPair, ByVal CurrentTagCreationProperty As TagCreationProperty, ByVal CurrentTagElementID As ElementId) As Boolean

        Dim GT As New GeneralTools
        Dim Param1 As String = ""
        Dim Param2 As String = ""
        Dim Param3 As String = ""
        Dim Param4 As String = ""
        Dim ElemParam1Pass As Boolean = False
        Dim ElemParam2Pass As Boolean = False
        Dim ElemParam3Pass As Boolean = False
        Dim ElemParam4Pass As Boolean = False

        Try

            'Make sure the tag's category matches the category of the Element.
            Dim CurrentTagElementType As Element = MyDoc.GetElement(CurrentTagElementID)
            ' The tag type must resolve and have a category, because its category name drives
            ' the match below.
            If CurrentTagElementType Is Nothing Then Return False
            If CurrentTagElementType.Category Is Nothing Then Return False
            Dim CurrentTag As String = CurrentTagElementType.Category.Name.ToString

            If CurrentElementViewPair.Elem.Category Is Nothing Then Return False
            Dim CurrentParent As String = CurrentElementViewPair.Elem.Category.Name.ToString

            ' The name-based category match runs only for English UIs; in other languages
            ' every tag passes this step unchanged.
            Select Case MyApp.Application.Language
                Case LanguageType.English_GB, LanguageType.English_USA

#Region "Language Exceptions"
                    ' These pairs are listed one by one because the rule below would reject
                    ' them, e.g. "Assemblies" trimmed to "Assemblie" is not found in "Assembly
                    ' Tags".
                    If CurrentParent = "Analytical Foundation Slabs" And CurrentTag = "Analytical Slab Foundation Tags" Then
                        Exit Select
                    ElseIf CurrentParent = "Assemblies" And CurrentTag = "Assembly Tags" Then
                        Exit Select
                    ElseIf CurrentParent = "Duct Accessories" And CurrentTag = "Duct Accessory Tags" Then
                        Exit Select
                    ElseIf CurrentParent = "Pipe Accessories" And CurrentTag = "Pipe Accessory Tags" Then
                        Exit Select
                    ElseIf CurrentParent = "Structural Trusses" And CurrentTag = "Structural Truss Tags" Then
                        Exit Select
                    ElseIf CurrentParent = "HVAC Zones" And CurrentTag = "Zone Tags" Then
                        Exit Select
                    ElseIf CurrentTag = "Multi-Category Tags" Then
                        Exit Select
                    ElseIf CurrentParent.Length > 1 And CurrentTag.Length > 1 Then
                        ' Drops the last letter of the plural category name and requires the
                        ' tag category to contain the rest. Example: "Doors" becomes "Door",
                        ' which is in "Door Tags", so it passes; "Walls" becomes "Wall", which
                        ' is not in "Door Tags", so it returns False.
                        If (Not CurrentTag.Contains(CurrentParent.Substring(0, CurrentParent.Length - 1))) Then
                            Return False
                        End If
                    End If
#End Region

            End Select

            'Element collector to see if element is already tagged in this view with tag
            Dim HasBeenTagged As Boolean = False

            'Create list of Element Ids which will store those Indep Tags we have found that don't meet the criteria and
            'should be removed prior to adding a new tag.
            Dim ExistingTags As New List(Of ElementId)

            ' Collecting with the view id limits the search to tags in this view; tags on the
            ' same element in other views are ignored.
            Dim ElementCollector As IEnumerable(Of Element) =
            New FilteredElementCollector(MyDoc, CurrentElementViewPair.View.Id) _
                .OfClass(GetType(IndependentTag)) _
                .WhereElementIsNotElementType() _
                .ToElements

            For Each IndTag As IndependentTag In ElementCollector

                'Quick null check
                If IndTag Is Nothing Then Continue For

                If IndTag.TaggedLocalElementId IsNot Nothing Then

                    ' A local id of -1 means the tag points into a linked model, so the linked
                    ' element's id is compared instead.
                    Dim FoundTagElemId As ElementId = IndTag.TaggedLocalElementId

                    If FoundTagElemId = ElementId.InvalidElementId Then
                        If IndTag.TaggedElementId IsNot Nothing Then
                            FoundTagElemId = IndTag.TaggedElementId.LinkedElementId
                        End If
                    End If

                    ' Only tags on this exact element count; tags in the view that sit on
                    ' other elements are passed over.
                    If FoundTagElemId = CurrentElementViewPair.Elem.Id Then 'Element has at least one tag already
                        HasBeenTagged = True
                        'If CheckBox is checked that indicates we want to collect only untagged elements in our search
                        If CheckBoxOnlyUntagged.Checked Then Return False
                        If CheckBoxDeleteExistingTags.Checked Then
                            ' Ids are gathered without duplicates so that one Delete call can
                            ' remove them all later.
                            If Not ExistingTags.Contains(IndTag.Id) Then
                                ExistingTags.Add(IndTag.Id)
                            End If
                        Else
                            'Check to see if the found tag is the type we'd like to add to our Element
                            If IndTag.GetTypeId = CurrentTagElementID Then
                                Return False
                            End If
                        End If
                    End If
                End If
            Next

            'No existing tags to remove from this Element
            If ExistingTags.Count = 0 Then
                ' With no tags to delete, the element is marked as handled in this view at once,
                ' so the deletion blocks below find nothing to do for it there.
                If Not ListOfPurgedElements.Contains(CurrentElementViewPair) Then
                    ListOfPurgedElements.Add(CurrentElementViewPair)
                End If
            End If

            'Evaluation of Parameter values of Supercomponent elements when their tag is added
            If CurrentTagCreationProperty.OnlyTagIf Then

                ' An empty Param1 means no conditions are set, so the element passes whatever
                ' Param2 to Param4 hold.
                If CurrentTagCreationProperty.Param1 = "" Then
                    'If we don't have a param 1, assume no parameters are set at all, and we'll just add a tag regardless
                    If CheckBoxDeleteExistingTags.Checked Then
                        ' The whole list is deleted on the first pass; the element's pair then
                        ' joins ListOfPurgedElements, so later passes and later calls delete
                        ' nothing in this view.
                        For Each ExistingTag In ExistingTags
                            If ExistingTags.Count > 0 Then
                                'Purged elements...for when 'Delete Existing tags' is checked.
                                If Not ListOfPurgedElements.Contains(CurrentElementViewPair) Then
                                    ListOfPurgedElements.Add(CurrentElementViewPair)
                                    MyDoc.Delete(ExistingTags)
                                End If
                            End If
                        Next
                    End If
                    Return True
                End If

                'Grab the first parameter value from current element
                Param1 = GT.GetParameterOrPropertyValue(CurrentElementViewPair.Elem, CurrentTagCreationProperty.Param1, MyDoc, "Either", MyDoc)
                ' After this line Param1 is never Nothing, so the test below always runs and
                ' PassCheck always gets a string.
                If Param1 Is Nothing Then Param1 = ""
                'Test parameter 1 based on the first conditional operator.
                If Param1 IsNot Nothing Then
                    ElemParam1Pass = PassCheck(CurrentTagCreationProperty.Param1Operator, Param1, CurrentTagCreationProperty.CompareValue1)
                End If
                'If the second parameter is null or the first check fails (and we're using AND logic, return).
                'I do an if here to check if we're using an OR statement, and if we're not and the first result
                'is a False, we can safely return and stop before grabbing parameter 2 (and actually comparing it).
                If CurrentTagCreationProperty.Param2 = "" Or Not ElemParam1Pass Then
                    'Likely the only time we'd be at the "Case False"...which is: we don't check parameter 2, nor do
                    'we delete the tag, we just return True as we know there are no other tags that exist on this element
                    'that we could potentially want to delete.
                    If ElemParam1Pass Then
                        If CheckBoxDeleteExistingTags.Checked Then
                            For Each ExistingTag In ExistingTags
                                If ExistingTags.Count > 0 Then
                                    'Purged elements...for when 'Delete Existing tags' is checked.
                                    If Not ListOfPurgedElements.Contains(CurrentElementViewPair) Then
                                        ListOfPurgedElements.Add(CurrentElementViewPair)
                                        MyDoc.Delete(ExistingTags)
                                    End If
                                End If
                            Next
                        End If
                        ' Conditions 3 and 4 are not tested on this path, even when they are
                        ' set.
                        Return ElemParam1Pass
                    Else
                        If CurrentTagCreationProperty.Param2 = "" And Not ElemParam1Pass Then Return ElemParam1Pass
                        If Not CurrentTagCreationProperty.UseORforParams Then Return ElemParam1Pass
                    End If
                End If

                ' Under OR logic a passing condition 1 satisfies condition 2 without reading
                ' it. Example: Param1 passes, UseORforParams is True, and condition 2 is
                ' skipped. Under AND logic condition 2 is read and must pass on its own.
                If ElemParam1Pass And CurrentTagCreationProperty.UseORforParams Then ElemParam2Pass = True
                'If the check is still not true, then we need to grab the second parameter value and evaluate it's value
                If Not ElemParam2Pass Then
                    'Get the second parameters value and evaluate it, then pass the result.
                    Param2 = GT.GetParameterOrPropertyValue(CurrentElementViewPair.Elem, CurrentTagCreationProperty.Param2, MyDoc, "Either", MyDoc)
                    If Param2 Is Nothing Then Param2 = ""
                    'Test parameter 2 based on the second conditional operator.
                    If Param2 IsNot Nothing Then
                        ElemParam2Pass = PassCheck(CurrentTagCreationProperty.Param2Operator, Param2, CurrentTagCreationProperty.CompareValue2)
                    End If
                End If
                'I decided to add a third and fourth parameter check. It is getting complicated, though prior to these 2
                'parameters being added (and necessary), we already KNOW that if we've made it past the hill with 3 stages,
                'parameters 3 and 4 will never come into play. At this point in the code, at a minimum, we've got to get
                'all 4 properties before we know if we need to add the tag or not. Jeeze.
                If ElemParam2Pass Then
                    If CurrentTagCreationProperty.Param3 = "" Then
                        ElemParam3Pass = True
                    Else
                        Param3 = GT.GetParameterOrPropertyValue(CurrentElementViewPair.Elem, CurrentTagCreationProperty.Param3, MyDoc, "Either", MyDoc)
                        If Param3 Is Nothing Then Param3 = ""
                        'Test parameter 3 based on the third conditional operator.
                        If Param3 IsNot Nothing Then
                            ElemParam3Pass = PassCheck(CurrentTagCreationProperty.Param3Operator, Param3, CurrentTagCreationProperty.CompareValue3)
                        End If
                    End If
                    If ElemParam3Pass Then
                        If CurrentTagCreationProperty.Param4 = "" Then
                            ElemParam4Pass = True
                        Else
                            Param4 = GT.GetParameterOrPropertyValue(CurrentElementViewPair.Elem, CurrentTagCreationProperty.Param4, MyDoc, "Either", MyDoc)
                            If Param4 Is Nothing Then Param4 = ""
                            'Test parameter 4 based on the fourth conditional operator.
                            If Param4 IsNot Nothing Then
                                ElemParam4Pass = PassCheck(CurrentTagCreationProperty.Param4Operator, Param4, CurrentTagCreationProperty.CompareValue4)
                            End If
                        End If
                    End If
                End If

                'TagCreationProperty without parameter checks.
            Else : ElemParam4Pass = True
            End If

            ' Existing tags are deleted only for elements that pass; failing elements keep
            ' their tags.
            If ElemParam4Pass Then 'Element Satisfies all parameter checks AND no tags exist on it that match the tag 
                If CheckBoxDeleteExistingTags.Checked Then
                    For Each ExistingTag In ExistingTags
                        If ExistingTags.Count > 0 Then
                            'Purged elements...for when 'Delete Existing tags' is checked.
                            If Not ListOfPurgedElements.Contains(CurrentElementViewPair) Then
                                ListOfPurgedElements.Add(CurrentElementViewPair)
                                MyDoc.Delete(ExistingTags)
                            End If
                        End If
                    Next
                End If
            End If
            ' False here also covers a failed condition 2, 3 or 4.
            Return ElemParam4Pass

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Compares one property value with one compare value for any of the four conditions. The
    ''' operator text must match exactly, and any unknown text falls through to "equals".
    ''' </summary>
    Private Function PassCheck(ByVal Param2Operator As String, ByVal ValueToCheck2 As String, ByVal CompareValue2 As String) As Boolean

        Dim ReturnBool As Boolean = False

        If Param2Operator = "contains" Then
            ' Text operators ignore case, and only "equals" trims the two values first.
            If ValueToCheck2.ToLower.Contains(CompareValue2.ToLower) Then ReturnBool = True
        ElseIf Param2Operator = "begins with" Then
            If ValueToCheck2.ToLower.StartsWith(CompareValue2.ToLower) Then ReturnBool = True
        ElseIf Param2Operator = "does not begin with" Then
            ' Exit Function leaves ReturnBool at False, so a match makes the negated operators
            ' fail.
            If ValueToCheck2.ToLower.StartsWith(CompareValue2.ToLower) Then Exit Function
            ReturnBool = True
        ElseIf Param2Operator = "ends with" Then
            If ValueToCheck2.ToLower.EndsWith(CompareValue2.ToLower) Then ReturnBool = True
        ElseIf Param2Operator = "does not end with" Then
            If ValueToCheck2.ToLower.EndsWith(CompareValue2.ToLower) Then Exit Function
            ReturnBool = True
        ElseIf Param2Operator = "is greater than" Then
            Dim Dummy As Decimal
            ' The comparison is numeric only when the compare value parses as a number. The
            ' value is then read with CDbl, and a non-numeric value throws, which the caller
            ' turns into False.
            Dim IsNumber As Boolean = Decimal.TryParse(CompareValue2, Dummy)
            If IsNumber Then
                ' An empty property value counts as zero. Example: "" compared against "5"
                ' becomes 0 > 5, which is False.
                If ValueToCheck2 = "" Then ValueToCheck2 = "0"
                If CDbl(ValueToCheck2) > CDbl(CompareValue2) Then ReturnBool = True
            Else
                ' Non-numeric compare values are ordered as strings using the Visual Basic
                ' string comparison set by Option Compare, not by size.
                If ValueToCheck2 > CompareValue2 Then ReturnBool = True
            End If
        ElseIf Param2Operator = "is greater than or equal to" Then
            Dim Dummy As Decimal
            Dim IsNumber As Boolean = Decimal.TryParse(CompareValue2, Dummy)
            If IsNumber Then
                If ValueToCheck2 = "" Then ValueToCheck2 = "0"
                If CDbl(ValueToCheck2) >= CDbl(CompareValue2) Then ReturnBool = True
            Else
                ' "Not less than" gives greater-or-equal in the string case.
                If Not ValueToCheck2 < CompareValue2 Then ReturnBool = True
            End If
        ElseIf Param2Operator = "is less than" Then
            Dim Dummy As Decimal
            Dim IsNumber As Boolean = Decimal.TryParse(CompareValue2, Dummy)
            If IsNumber Then
                If ValueToCheck2 = "" Then ValueToCheck2 = "0"
                If CDbl(ValueToCheck2) < CDbl(CompareValue2) Then ReturnBool = True
            Else
                If ValueToCheck2 < CompareValue2 Then ReturnBool = True
            End If
        ElseIf Param2Operator = "is less than or equal to" Then
            Dim Dummy As Decimal
            Dim IsNumber As Boolean = Decimal.TryParse(CompareValue2, Dummy)
            If IsNumber Then
                If ValueToCheck2 = "" Then ValueToCheck2 = "0"
                If CDbl(ValueToCheck2) <= CDbl(CompareValue2) Then ReturnBool = True
            Else
                ' "Not greater than" gives less-or-equal in the string case.
                If Not ValueToCheck2 > CompareValue2 Then ReturnBool = True
            End If
        ElseIf Param2Operator = "does not equal" Then
            If ValueToCheck2.ToLower <> CompareValue2.ToLower Then ReturnBool = True
        ElseIf Param2Operator = "does not contain" Then
            If ValueToCheck2.ToLower.Contains(CompareValue2.ToLower) Then Exit Function
            ReturnBool = True
        Else 'Assume your "equals" if nothing selected
            ' Trimming means "Level 1 " equals "level 1", while "does not equal" above
            ' compares without trimming.
            If ValueToCheck2.ToLower.Trim = CompareValue2.ToLower.Trim Then ReturnBool = True
        End If
        Return ReturnBool

    End Function

#End Region

#Disable Warning BC41999
End Class
