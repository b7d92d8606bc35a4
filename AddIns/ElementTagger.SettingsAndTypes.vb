Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Architecture
Imports System.Math
Partial Public Class ElementTagger
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every handler from here down to the base-scale box only calls StartedCustomEdit. That makes
    ''' StartedCustomEdit the one place where any change is handled, whether to units, offsets,
    ''' operations, factors, scaling or the four parameter conditions. A new setting control needs
    ''' the same kind of handler before its edits are handled there.
    ''' </summary>
    Private Sub ComboBoxUnits_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxUnits.SelectedIndexChanged
        StartedCustomEdit()
    End Sub
    Private Sub TextBoxOffsetX_TextChanged(sender As Object, e As EventArgs) Handles TextBoxOffsetX.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub TextBoxOffsetY_TextChanged(sender As Object, e As EventArgs) Handles TextBoxOffsetY.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub CheckBoxScale_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxScale.CheckedChanged
        StartedCustomEdit()
    End Sub

    Private Sub ComboBoxOffsetXOperation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxOffsetXOperation.SelectedIndexChanged
        StartedCustomEdit()
    End Sub

    Private Sub TextBoxOffsetXParameter_TextChanged(sender As Object, e As EventArgs) Handles TextBoxOffsetXParameter.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub TextBoxFactorX_TextChanged(sender As Object, e As EventArgs) Handles TextBoxFactorX.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub ComboBoxOffsetYOperation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxOffsetYOperation.SelectedIndexChanged
        StartedCustomEdit()
    End Sub

    Private Sub TextBoxOffsetYParameter_TextChanged(sender As Object, e As EventArgs) Handles TextBoxOffsetYParameter.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub TextBoxFactorY_TextChanged(sender As Object, e As EventArgs) Handles TextBoxFactorY.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub CheckBoxParametersAreDistanceType_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxParametersAreDistanceType.CheckedChanged
        StartedCustomEdit()
    End Sub

    ''' <summary>
    ''' Each of the four conditions has its own parameter box, operator combo and value box. All
    ''' twelve controls raise the same call, so editing any part of any condition is treated the
    ''' same way.
    ''' </summary>
    Private Sub TextBoxParam1_TextChanged(sender As Object, e As EventArgs) Handles TextBoxParam1.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub ComboBoxCompareOperator1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxCompareOperator1.SelectedIndexChanged
        StartedCustomEdit()
    End Sub

    Private Sub TextBoxValueToCheck1_TextChanged(sender As Object, e As EventArgs) Handles TextBoxValueToCheck1.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub TextBoxParam2_TextChanged(sender As Object, e As EventArgs) Handles TextBoxParam2.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub ComboBoxCompareOperator2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxCompareOperator2.SelectedIndexChanged
        StartedCustomEdit()
    End Sub

    Private Sub TextBoxValueToCheck2_TextChanged(sender As Object, e As EventArgs) Handles TextBoxValueToCheck2.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub TextBoxParam3_TextChanged(sender As Object, e As EventArgs) Handles TextBoxParam3.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub ComboBoxCompareOperator3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxCompareOperator3.SelectedIndexChanged
        StartedCustomEdit()
    End Sub

    Private Sub TextBoxValueToCheck3_TextChanged(sender As Object, e As EventArgs) Handles TextBoxValueToCheck3.TextChanged
        StartedCustomEdit()
    End Sub
    Private Sub TextBoxParam4_TextChanged(sender As Object, e As EventArgs) Handles TextBoxParam4.TextChanged
        StartedCustomEdit()
    End Sub

    Private Sub ComboBoxCompareOperator4_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxCompareOperator4.SelectedIndexChanged
        StartedCustomEdit()
    End Sub

    Private Sub TextBoxValueToCheck4_TextChanged(sender As Object, e As EventArgs) Handles TextBoxValueToCheck4.TextChanged
        StartedCustomEdit()
    End Sub

    ''' <summary>
    ''' The base-scale text is the last control routed this way. Its value is not read or checked
    ''' here.
    ''' </summary>
    Private Sub TextBoxBaseScale_TextChanged(sender As Object, e As EventArgs) Handles TextBoxBaseScale.TextChanged
        StartedCustomEdit()
    End Sub

    ''' <summary>
    ''' CheckedChanged fires both when the button becomes checked and when it becomes unchecked, so
    ''' the links checkbox follows the current state in either direction.
    ''' </summary>
    Private Sub RadioButtonAllElements_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonAllElements.CheckedChanged
        If DoneInitializing Then
            CheckBoxIncludeLinks.Enabled = RadioButtonAllElements.Checked
            ' Clearing the box whenever it is disabled means a greyed-out checkbox never still
            ' reads as checked. For example, if links were ticked and the user then moves off all
            ' elements, Checked ends up False.
            If Not CheckBoxIncludeLinks.Enabled Then CheckBoxIncludeLinks.Checked = False
        End If
    End Sub

    Private Sub WatchVideoButton_Click(sender As Object, e As EventArgs) Handles WatchVideoButton.Click

        Try
            ' The Windows domain name, upper-cased so the comparisons below do not depend on its
            ' case.
            Dim CurrentDomainName As String = Environment.UserDomainName.ToUpper
            ' If the domain contains the first literal or equals the second exactly, the first
            ' video address opens. Any other domain opens the second address.
            If CurrentDomainName.Contains("GARNETRA") Or CurrentDomainName = "TT" Then
                System.Diagnostics.Process.Start("https://videos.example/element-tagger-internal")

            Else
                System.Diagnostics.Process.Start("https://videos.example/element-tagger")
            End If
        Catch ex As Exception
            MsgBox("Unable to open video.  Please go to www.zenvarexprojects.com and click on the video link.", MsgBoxStyle.OkOnly, "Web error")
        End Try
    End Sub


    ''' <summary>
    ''' Holds every setting of one tag preset. Offsets, factors, compare values and the base scale
    ''' are kept as raw strings, so they must be parsed before any arithmetic.
    ''' </summary>
    Public Structure TagCreationProperty
        Public PresetName As String ' name of user-created preset to be saved that contains all these properties
        Public TagPresetDescription As String
        Public Category As String
        Public FamilyType As String
        Public Orientation As String
        Public HasLeader As Boolean
        Public LeaderType As String
        Public OffsetFrom As String
        Public OffsetUnits As String
        Public OffsetX As String
        Public OffsetXOperand As String
        Public OffsetXParameter As String
        Public XFactor As String
        Public OffsetY As String
        Public OffsetYOperand As String
        Public OffsetYParameter As String
        Public Yfactor As String
        Public RelativeToRotation As Boolean
        ''' <summary>
        ''' OnlyTagIf, together with the four ParamN, ParamNOperator and CompareValueN triples,
        ''' describes up to four parameter conditions, which UseORforParams combines.
        ''' </summary>
        Public OnlyTagIf As Boolean
        Public Param1 As String
        Public Param1Operator As String
        Public CompareValue1 As String
        Public Param2 As String
        Public Param2Operator As String
        Public CompareValue2 As String
        Public Param3 As String
        Public Param3Operator As String
        Public CompareValue3 As String
        Public Param4 As String
        Public Param4Operator As String
        Public CompareValue4 As String
        Public Rotation180DegreeLimit As Boolean ' if element is less than 180 rotation from level rotation don't tag with that type
        Public RotationSameSideLimit As Boolean ' if element is not on same side of level don't tag with that type
        Public ParametersAreDistanceType As Boolean ' if parameters are set to convert internal units to distance type
        Public UseScaleFactor As Boolean
        Public BaseScaleFactor As String
        Public UseORforParams As Boolean 'if true, tag if any of the params meet their respective condition.  If false, tag if all meet condition
        Public TypeID As ElementId

        ''' <summary>
        ''' Two presets are equal when their PresetName and TagPresetDescription both match, and all
        ''' other fields are ignored. For example, two presets named "Doors" with description "Left"
        ''' but with offsets "1" and "2" count as equal, so list lookups such as Contains or IndexOf
        ''' treat them as the same preset. An argument of another type fails the DirectCast, and the
        ''' Catch returns False.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                Dim PresetNameToCompare As String = DirectCast(obj, TagCreationProperty).PresetName
                Dim PresetDescToCompare As String = DirectCast(obj, TagCreationProperty).TagPresetDescription
                If PresetNameToCompare = Me.PresetName And PresetDescToCompare = Me.TagPresetDescription Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' Bundles geometry and identity details for one element: points, tangents, normals, curve
    ''' points, the source reference, host, level and connected element GUIDs. Because it is a
    ''' Structure, assignment copies it. The XYZ, list, Reference and Element members are
    ''' references, though, so copies share those objects.
    ''' </summary>
    Public Structure LocationInformation
        Public Property LocationType As String
        Public Property StartPoint As XYZ
        Public Property Normal As XYZ
        Public Property EndPoint As XYZ
        Public Property Rotation As Double
        Public Property CenterPoint As XYZ
        Public Property StartTangent As XYZ
        Public Property EndTangent As XYZ
        Public Property CurvePointsList As IList(Of XYZ)
        Public Property SourceReference As Reference
        Public Property SourceVectorDirection As XYZ
        Public Property SourceHostElement As Element
        Public Property NormalAtUV As XYZ
        Public Property CurrentLevel As Level
        ''' <summary>
        ''' Radius, Length, RadiusX and RadiusY are strings, so callers must convert them before
        ''' doing any calculation with them.
        ''' </summary>
        Public Property Radius As String
        Public Property Length As String
        Public Property RadiusX As String
        Public Property RadiusY As String
        Public Property SourceElementID As ElementId
        Public Property SourceElementGUID As String
        Public Property SourceElementDocumentName As String
        ''' <summary>
        ''' These are lists of GUID strings, not ElementIds.
        ''' </summary>
        Public Property StartConnectedElementGUIDs As List(Of String)
        Public Property EndConnectedElementGUIDs As List(Of String)
    End Structure

    ''' <summary>
    ''' Pairs an Element with a View and carries a RevitLinkInstance and a Transform alongside them.
    ''' Copying the structure copies only these references, not the objects they point to.
    ''' </summary>
    Public Structure ElementViewPair
        Public Elem As Element
        Public View As View
        Public LinkInstance As RevitLinkInstance
        Public MyDocTransform As Transform
    End Structure


End Class
