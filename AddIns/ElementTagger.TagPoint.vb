Option Explicit On
Imports Autodesk.Revit.DB

Partial Public Class ElementTagger
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Works out the tag point in several steps. It finds a base location and plan angle for the
    ''' element, then builds a bounding box of its geometry turned back to zero angle. It moves the
    ''' location into host coordinates with the link transform and picks an anchor from OffsetFrom.
    ''' It then adds X and Y offsets (scaled, converted to feet and optionally combined with a
    ''' parameter), places them in the view plane, and, if asked, rotates the result back with the
    ''' element. It returns Nothing when no base location can be found.
    ''' </summary>
    Private Function GetPointForTagInsertion(CurrentElementViewPair As ElementViewPair, CurrentTagCreationProperty As TagCreationProperty) As XYZ
        'This function should return the offset and rotation point for the tag
        'This function will start by determining the direction and central location of the element

        'from point based families
        Dim LocPoint As LocationPoint
        ' TryCast gives Nothing for any location that is not a point, so the curve, fabrication,
        ' family-instance and bounding-box checks below are tried in that order.
        LocPoint = TryCast(CurrentElementViewPair.Elem.Location, LocationPoint)
        Dim NewElementLocation As XYZ = Nothing
        ' Angle in radians, counterclockwise from the X axis in plan. It stays 0 unless a bound
        ' curve sets it here or a family instance's hand orientation sets it further down.
        Dim NewElementRotation As Double
        If LocPoint Is Nothing Then
            'Check for the Curve location
            Dim AnyLocCurve As LocationCurve = TryCast(CurrentElementViewPair.Elem.Location, LocationCurve)
            If Not AnyLocCurve Is Nothing Then
                Dim AnyCurve As Curve = AnyLocCurve.Curve
                ' For a bound curve the location is the start point and the angle is the
                ' start-to-end direction, for example start (0,0) and end (0,5) give Atan2(5,0) =
                ' π/2. An unbound curve is only used when it is an Arc, and then its centre is
                ' taken and the angle stays 0.
                If AnyCurve.IsBound Then
                    'From direct line location
                    NewElementLocation = New XYZ(AnyLocCurve.Curve.GetEndPoint(0).X, AnyLocCurve.Curve.GetEndPoint(0).Y, AnyLocCurve.Curve.GetEndPoint(0).Z)
                    If AnyLocCurve.Curve.GetEndPoint(1) IsNot Nothing Then
                        NewElementRotation = Math.Atan2(AnyLocCurve.Curve.GetEndPoint(1).Y - AnyLocCurve.Curve.GetEndPoint(0).Y, AnyLocCurve.Curve.GetEndPoint(1).X - AnyLocCurve.Curve.GetEndPoint(0).X)
                    End If
                Else
                    'From the Arc location
                    Dim AnyArc As Arc = TryCast(AnyLocCurve.Curve, Arc)
                    If Not AnyArc Is Nothing Then
                        NewElementLocation = New XYZ(AnyArc.Center.X, AnyArc.Center.Y, AnyArc.Center.Z)
                    End If
                End If
            End If
        Else
            'we have a point based family, possibly with pad
            NewElementLocation = New XYZ(LocPoint.Point.X, LocPoint.Point.Y, LocPoint.Point.Z)
        End If

        ' Each fallback only runs while the location is still Nothing, so a location found by an
        ' earlier check always wins over the later ones.
        If NewElementLocation Is Nothing Then
            Try
                Dim AnyFabPart As FabricationPart = TryCast(CurrentElementViewPair.Elem, FabricationPart)
                If Not AnyFabPart Is Nothing Then
                    NewElementLocation = AnyFabPart.Origin
                End If
            Catch ex As Exception
                Dim errstring As String = ""
            End Try
        End If

        If NewElementLocation Is Nothing Then
            Try
                Dim AnyFamInst As FamilyInstance = TryCast(CurrentElementViewPair.Elem, FamilyInstance)
                If Not AnyFamInst Is Nothing Then
                    ' For family instances without a point or curve location, the origin of the
                    ' total transform is used as the element location.
                    NewElementLocation = AnyFamInst.GetTotalTransform.Origin
                End If
            Catch ex As Exception
            End Try
        End If


        ' Floors, ceilings and revision clouds use the centre of their bounding box in this view,
        ' for example Min (0,0,0) and Max (10,4,1) give (5,2,0.5). A Nothing bounding box leaves
        ' the location Nothing, so the method returns Nothing below.
        If NewElementLocation Is Nothing Then
            'Floor and ceiling location
            'We will assume these things are always rectangularish and standing up... ok?
            Try
                Dim AnyFloor As Floor = TryCast(CurrentElementViewPair.Elem, Floor)
                Dim AnyCeiling As Ceiling = TryCast(CurrentElementViewPair.Elem, Ceiling)
                Dim AnyCloud As RevisionCloud = TryCast(CurrentElementViewPair.Elem, RevisionCloud)
                If Not AnyFloor Is Nothing Then
                    Dim CurrentBB As BoundingBoxXYZ = CurrentElementViewPair.Elem.BoundingBox(CurrentElementViewPair.View)
                    If Not CurrentBB Is Nothing Then
                        Try
                            NewElementLocation = (CurrentBB.Min + CurrentBB.Max) / 2
                        Catch ex As Exception
                            Dim errstring As String = ""
                        End Try
                    End If
                ElseIf Not AnyCeiling Is Nothing Then
                    Dim CurrentBB As BoundingBoxXYZ = CurrentElementViewPair.Elem.BoundingBox(CurrentElementViewPair.View)
                    If Not CurrentBB Is Nothing Then
                        Try
                            NewElementLocation = (CurrentBB.Min + CurrentBB.Max) / 2
                        Catch ex As Exception
                            Dim errstring As String = ""
                        End Try
                    End If
                ElseIf Not AnyCloud Is Nothing Then
                    Dim CurrentBB As BoundingBoxXYZ = CurrentElementViewPair.Elem.BoundingBox(CurrentElementViewPair.View)
                    If Not CurrentBB Is Nothing Then
                        Try
                            NewElementLocation = (CurrentBB.Min + CurrentBB.Max) / 2
                        Catch ex As Exception
                            Dim errstring As String = ""
                        End Try
                    End If
                End If
            Catch ex As Exception
            End Try
        End If

        ' Callers must treat Nothing as "no tag point" for this element.
        If NewElementLocation Is Nothing Then
            'Element location could not be found for some reason...
            Return Nothing
        End If

        ' These start as zero vectors and are only replaced for family instances.
        Dim ThisFacingOrientation As New XYZ
        Dim ThisHandOrientation As New XYZ
        Dim XYZtransform As Autodesk.Revit.DB.Transform = Nothing

        ' Geometry options come from MyDoc, and no view is set on them, so the bounding box below
        ' is taken from the model geometry and not the view's.
        Dim geo_options = MyDoc.Application.Create.NewGeometryOptions

        'Try to get the geometry location for first use
        Dim ThisFamInst As FamilyInstance = TryCast(CurrentElementViewPair.Elem, FamilyInstance)
        Dim InitialElementRotation As Double
        Dim BBxyz As BoundingBoxXYZ = Nothing
        Try
            If Not ThisFamInst Is Nothing Then
                ThisFacingOrientation = ThisFamInst.FacingOrientation
                ThisHandOrientation = ThisFamInst.HandOrientation
                'This last confirmation line is to catch cases when the facing/handing orientation is not set
                'For example, in a system panel family with a wire flowing horizontally
                If Math.Abs(ThisFacingOrientation.X) < 0.0001 And Math.Abs(ThisFacingOrientation.Y) < 0.0001 Then
                    ThisHandOrientation = New XYZ(ThisHandOrientation.Y, -ThisHandOrientation.X, ThisHandOrientation.Z)
                    ThisFacingOrientation = New XYZ(ThisHandOrientation.Y, -ThisHandOrientation.X, ThisHandOrientation.Z)
                    ' A flipped work plane reverses the plan direction of the hand vector, keeping
                    ' its Z.
                    If ThisFamInst.CanFlipWorkPlane Then
                        If ThisFamInst.IsWorkPlaneFlipped Then
                            ThisHandOrientation = New XYZ(-ThisHandOrientation.X, -ThisHandOrientation.Y, ThisHandOrientation.Z)
                            ThisFacingOrientation = New XYZ(-ThisHandOrientation.X, -ThisHandOrientation.Y, ThisHandOrientation.Z)
                        End If
                    End If

                    ' FacingFlipped is read inside its own Try, so a failure here still lets the
                    ' angle be computed from the hand vector as it stands.
                    Try
                        If ThisFamInst.FacingFlipped Then
                            ThisHandOrientation = New XYZ(-ThisHandOrientation.X, -ThisHandOrientation.Y, ThisHandOrientation.Z)
                            ThisFacingOrientation = New XYZ(-ThisHandOrientation.X, -ThisHandOrientation.Y, ThisHandOrientation.Z)
                        End If
                    Catch ex As Exception
                    End Try

                End If
                ' For family instances the hand direction replaces any angle taken from a curve,
                ' for example hand (0,1,0) gives π/2.
                NewElementRotation = Math.Atan2(ThisHandOrientation.Y, ThisHandOrientation.X)
            End If

            ' Keeps the element's own angle before any link rotation. The same-side swap and the
            ' relative-rotation step use it later. If the Try fails before this line it keeps its
            ' default of 0.
            InitialElementRotation = NewElementRotation

            'Get the current BB and correct things for orientation
            If Math.Abs(NewElementRotation) > 0.000001 Then
                ' The geometry is turned by minus the element angle about the element location, so
                ' the box is aligned to the element's own axes. A part 6 long along Y at angle π/2
                ' comes out 6 long along X. Angles under 0.000001 skip the transform.
                XYZtransform = Autodesk.Revit.DB.Transform.CreateRotationAtPoint(XYZ.BasisZ, -NewElementRotation, NewElementLocation)
            End If

            'BB calculated using unrotated geometry
            geo_options.ComputeReferences = True
            ' The geometry is read with ComputeReferences set. A Nothing result leaves BBxyz
            ' Nothing, and then the bounding-box anchors are not used.
            Dim UnrotatedGeoElem As GeometryElement = CurrentElementViewPair.Elem.Geometry(geo_options)
            If Not UnrotatedGeoElem Is Nothing Then
                If Not XYZtransform Is Nothing Then
                    'Rotated according to hand
                    Dim GeoElem As GeometryElement = UnrotatedGeoElem.GetTransformed(XYZtransform)
                    BBxyz = GeoElem.GetBoundingBox
                Else
                    BBxyz = UnrotatedGeoElem.GetBoundingBox
                End If
            End If
        Catch ex As Exception
        End Try

        Dim LinkTransform As Autodesk.Revit.DB.Transform
        ' With no link transform the identity is used, which has a zero origin and zero angle, so
        ' the location passes through unchanged.
        If CurrentElementViewPair.MyDocTransform Is Nothing Then
            LinkTransform = Autodesk.Revit.DB.Transform.Identity
        Else
            LinkTransform = CurrentElementViewPair.MyDocTransform
        End If

        'Offset internalPoint points to link transform
        Dim LinkOrigin As XYZ = New XYZ(LinkTransform.Origin.X, LinkTransform.Origin.Y, LinkTransform.Origin.Z)
        ' The location, and below the anchors, are moved by the link origin first, then rotated
        ' about that origin by the angle of the link's X basis. Example: origin (10,0,0), BasisX
        ' (0,1,0) and local point (1,0,0) give (11,0,0), then (10,1,0) after the π/2 turn. Only a
        ' turn about Z is applied here.
        NewElementLocation = New XYZ(NewElementLocation.X + LinkOrigin.X, NewElementLocation.Y + LinkOrigin.Y, NewElementLocation.Z + LinkOrigin.Z)

        'Do rotation corrections according to the link file transform
        Dim ThisAngle = Math.Atan2(LinkTransform.BasisX.Y, LinkTransform.BasisX.X)
        Dim OriginPoint = LinkTransform.Origin
        Dim ThisTransform As Autodesk.Revit.DB.Transform = Autodesk.Revit.DB.Transform.CreateRotationAtPoint(XYZ.BasisZ, ThisAngle, OriginPoint)
        NewElementLocation = ThisTransform.OfPoint(NewElementLocation)


        'Once we know the rotation and create the element location reference point
        Dim FinalFamilyLocation As XYZ = NewElementLocation
        ' Alternative anchors that the same-side limit uses instead of the chosen anchor when the
        ' element angle is near +90° (CornerPoint) or -90° (CornerPoint2).
        Dim CornerPoint As New XYZ
        Dim CornerPoint2 As New XYZ


        'The following section is to get the offset second point for rotated points
        Dim TopLeft As New XYZ
        Dim TopCenter As New XYZ
        Dim TopRight As New XYZ

        Dim MiddleLeft As New XYZ
        Dim MiddleCenter As New XYZ
        Dim MiddleRight As New XYZ

        Dim BottomLeft As New XYZ
        Dim BottomCenter As New XYZ
        Dim BottomRight As New XYZ

        ' Stays (0,0,0) when the element has no bounding box in the view. It is the pivot for the
        ' half-turn flip further down.
        Dim ViewCenter As New XYZ

        If Not BBxyz Is Nothing Then
            'use the correct bounding box to find the actual element bounding box
            TopLeft = ThisTransform.OfPoint(New XYZ(BBxyz.Min.X + LinkOrigin.X, BBxyz.Max.Y + LinkOrigin.Y, BBxyz.Max.Z + LinkOrigin.Z))
            TopCenter = ThisTransform.OfPoint(New XYZ((BBxyz.Min.X + BBxyz.Max.X) / 2 + LinkOrigin.X, BBxyz.Max.Y + LinkOrigin.Y, BBxyz.Max.Z + LinkOrigin.Z))
            TopRight = ThisTransform.OfPoint(New XYZ(BBxyz.Max.X + LinkOrigin.X, BBxyz.Max.Y + LinkOrigin.Y, BBxyz.Max.Z + LinkOrigin.Z))

            MiddleLeft = ThisTransform.OfPoint(New XYZ(BBxyz.Min.X + LinkOrigin.X, (BBxyz.Min.Y + BBxyz.Max.Y) / 2 + LinkOrigin.Y, (BBxyz.Min.Z + BBxyz.Max.Z) / 2 + LinkOrigin.Z))
            MiddleCenter = ThisTransform.OfPoint(New XYZ((BBxyz.Min.X + BBxyz.Max.X) / 2 + LinkOrigin.X, (BBxyz.Min.Y + BBxyz.Max.Y) / 2 + LinkOrigin.Y, (BBxyz.Min.Z + BBxyz.Max.Z) / 2 + LinkOrigin.Z))
            MiddleRight = ThisTransform.OfPoint(New XYZ(BBxyz.Max.X + LinkOrigin.X, (BBxyz.Min.Y + BBxyz.Max.Y) / 2 + LinkOrigin.Y, (BBxyz.Min.Z + BBxyz.Max.Z) / 2 + LinkOrigin.Z))

            BottomLeft = ThisTransform.OfPoint(New XYZ(BBxyz.Min.X + LinkOrigin.X, BBxyz.Min.Y + LinkOrigin.Y, BBxyz.Min.Z + LinkOrigin.Z))
            BottomCenter = ThisTransform.OfPoint(New XYZ((BBxyz.Min.X + BBxyz.Max.X) / 2 + LinkOrigin.X, BBxyz.Min.Y + LinkOrigin.Y, BBxyz.Min.Z + LinkOrigin.Z))
            BottomRight = ThisTransform.OfPoint(New XYZ(BBxyz.Max.X + LinkOrigin.X, BBxyz.Min.Y + LinkOrigin.Y, BBxyz.Min.Z + LinkOrigin.Z))
        End If

        'Get the bounding box (even if the location above may be right...
        Dim BoundingBox As BoundingBoxXYZ = CurrentElementViewPair.Elem.BoundingBox(CurrentElementViewPair.View)
        If Not BoundingBox Is Nothing Then
            ' Centre of the view-specific box, placed by the link like the other anchors.
            ViewCenter = ThisTransform.OfPoint(New XYZ((BoundingBox.Max.X + BoundingBox.Min.X) / 2 + LinkOrigin.X, (BoundingBox.Max.Y + BoundingBox.Min.Y) / 2 + LinkOrigin.Y, (BoundingBox.Max.Z + BoundingBox.Min.Z) / 2 + LinkOrigin.Z))
        End If

        ' OffsetFrom must match these texts exactly. Any other text falls to the Else branch. Each
        ' anchor has a CornerPoint for angles between 45° and 135° and a CornerPoint2 for angles
        ' between -135° and -45°, and Middle Center uses itself for both.
        If CurrentTagCreationProperty.OffsetFrom = "Bounding Box: Top Left" Then
            If Not BBxyz Is Nothing Then FinalFamilyLocation = TopLeft
            If Not BBxyz Is Nothing Then CornerPoint = TopRight
            If Not BBxyz Is Nothing Then CornerPoint2 = BottomLeft
        ElseIf CurrentTagCreationProperty.OffsetFrom = "Bounding Box: Top Center" Then
            If Not BBxyz Is Nothing Then FinalFamilyLocation = TopCenter
            If Not BBxyz Is Nothing Then CornerPoint = MiddleRight
            If Not BBxyz Is Nothing Then CornerPoint2 = MiddleLeft
        ElseIf CurrentTagCreationProperty.OffsetFrom = "Bounding Box: Top Right" Then
            If Not BBxyz Is Nothing Then FinalFamilyLocation = TopRight
            If Not BBxyz Is Nothing Then CornerPoint = BottomRight
            If Not BBxyz Is Nothing Then CornerPoint2 = TopLeft
        ElseIf CurrentTagCreationProperty.OffsetFrom = "Bounding Box: Middle Left" Then
            If Not BBxyz Is Nothing Then FinalFamilyLocation = MiddleLeft
            If Not BBxyz Is Nothing Then CornerPoint = TopCenter
            If Not BBxyz Is Nothing Then CornerPoint2 = BottomCenter
        ElseIf CurrentTagCreationProperty.OffsetFrom = "Bounding Box: Middle Center" Then
            If Not BBxyz Is Nothing Then FinalFamilyLocation = MiddleCenter
            If Not BBxyz Is Nothing Then CornerPoint = MiddleCenter
            If Not BBxyz Is Nothing Then CornerPoint2 = MiddleCenter
        ElseIf CurrentTagCreationProperty.OffsetFrom = "Bounding Box: Middle Right" Then
            If Not BBxyz Is Nothing Then FinalFamilyLocation = MiddleRight
            If Not BBxyz Is Nothing Then CornerPoint = BottomCenter
            If Not BBxyz Is Nothing Then CornerPoint2 = TopCenter
        ElseIf CurrentTagCreationProperty.OffsetFrom = "Bounding Box: Bottom Left" Then
            If Not BBxyz Is Nothing Then FinalFamilyLocation = BottomLeft
            If Not BBxyz Is Nothing Then CornerPoint = TopLeft
            If Not BBxyz Is Nothing Then CornerPoint2 = BottomRight
        ElseIf CurrentTagCreationProperty.OffsetFrom = "Bounding Box: Bottom Center" Then
            If Not BBxyz Is Nothing Then FinalFamilyLocation = BottomCenter
            If Not BBxyz Is Nothing Then CornerPoint = MiddleLeft
            If Not BBxyz Is Nothing Then CornerPoint2 = MiddleRight
        ElseIf CurrentTagCreationProperty.OffsetFrom = "Bounding Box: Bottom Right" Then
            If Not BBxyz Is Nothing Then FinalFamilyLocation = BottomRight
            If Not BBxyz Is Nothing Then CornerPoint = BottomLeft
            If Not BBxyz Is Nothing Then CornerPoint2 = TopRight
        Else
            ' Setting the corner points to Nothing makes the same-side step flip offset signs
            ' instead of moving the anchor.
            FinalFamilyLocation = NewElementLocation
            CornerPoint = Nothing
            CornerPoint2 = Nothing
        End If

        Dim GT As New GeneralTools
        Dim NewTagLocation As New XYZ

        ' Empty offset and factor texts are written back into the property object as "0" and "1",
        ' so the defaults stay on it for later calls.
        If CurrentTagCreationProperty.OffsetX = "" Then
            CurrentTagCreationProperty.OffsetX = "0"
        End If
        If CurrentTagCreationProperty.XFactor = "" Then
            CurrentTagCreationProperty.XFactor = "1"
        End If
        Dim RawOffsetXValue As Double = 0
        Dim InitialRawOffsetXValue As Double = 0
        Try
            ' The text is converted to Double implicitly. Non-numeric text throws and the outer
            ' Catch sets the X offset to 0.
            InitialRawOffsetXValue = CurrentTagCreationProperty.OffsetX

            'Adjust this to scale
            Try
                ' Multiplier is view scale divided by base scale, for example view scale 100, base
                ' 50 and offset 2 give 4. A base of 0 leaves the offset unchanged.
                If CurrentTagCreationProperty.UseScaleFactor Then
                    Dim BaseScaleFactor As Double = CurrentTagCreationProperty.BaseScaleFactor
                    Dim ScaleMultiplier As Double
                    If BaseScaleFactor = 0 Then
                        ScaleMultiplier = 1
                    Else
                        ScaleMultiplier = CurrentElementViewPair.View.Scale / BaseScaleFactor
                    End If
                    InitialRawOffsetXValue *= ScaleMultiplier
                End If
            Catch
            End Try


            'We need to add the parameter and operator if more than 0
            If CurrentTagCreationProperty.OffsetXParameter = "" Then
                ' With no parameter, the offset is the scaled value turned from the selected units
                ' into feet.
                RawOffsetXValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetXValue)
            Else
                Dim RawOffsetXString As String = ""
                Try
                    ' The parameter text is read from the element. If flagged as a distance it is
                    ' turned from project units into feet, then combined as base op parameter
                    ' times XFactor.
                    RawOffsetXString = GT.GetParameterOrPropertyValue(CurrentElementViewPair.Elem, CurrentTagCreationProperty.OffsetXParameter, MyDoc, "Either", MyDoc)
                    If CurrentTagCreationProperty.ParametersAreDistanceType Then
                        RawOffsetXString = GT.ConvertProjectUnitsToFeet(RawOffsetXString, MyDoc)
                    End If

                    If CurrentTagCreationProperty.OffsetXOperand = "Plus" Then
                        ' Example: 10 mm base (about 0.0328 ft), parameter 2, factor 0.5 and Plus
                        ' give about 1.0328. "Divided By" computes base / parameter and then
                        ' multiplies by the factor. An operand matching none of the four leaves
                        ' the offset at 0.
                        RawOffsetXValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetXValue) + CDbl(RawOffsetXString) * CurrentTagCreationProperty.XFactor
                    ElseIf CurrentTagCreationProperty.OffsetXOperand = "Minus" Then
                        RawOffsetXValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetXValue) - CDbl(RawOffsetXString) * CurrentTagCreationProperty.XFactor
                    ElseIf CurrentTagCreationProperty.OffsetXOperand = "Times" Then
                        RawOffsetXValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetXValue) * CDbl(RawOffsetXString) * CurrentTagCreationProperty.XFactor
                    ElseIf CurrentTagCreationProperty.OffsetXOperand = "Divided By" Then
                        ' A parameter of 0 would give an endless offset; it is handled as a failed read.
                        If CDbl(RawOffsetXString) = 0 Then Throw New DivideByZeroException()
                        RawOffsetXValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetXValue) / CDbl(RawOffsetXString) * CurrentTagCreationProperty.XFactor
                    End If
                Catch ex As Exception
                    ' If reading or converting the parameter throws, only the scaled base offset
                    ' is kept.
                    RawOffsetXValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetXValue)
                End Try
            End If
        Catch
            RawOffsetXValue = 0
        End Try

        If FinalFamilyLocation Is Nothing Then
            Return Nothing
        End If

        ' Same defaults, scaling, units and operand rules as for X, using the Y fields.
        If CurrentTagCreationProperty.OffsetY = "" Then
            CurrentTagCreationProperty.OffsetY = "0"
        End If
        If CurrentTagCreationProperty.Yfactor = "" Then
            CurrentTagCreationProperty.Yfactor = "1"
        End If

        Dim RawOffsetYValue As Double = 0
        Dim InitialRawOffsetYValue As Double = 0
        Try
            InitialRawOffsetYValue = CurrentTagCreationProperty.OffsetY

            'Adjust this to scale
            Try
                If CurrentTagCreationProperty.UseScaleFactor Then
                    Dim BaseScaleFactor As Double = CurrentTagCreationProperty.BaseScaleFactor
                    Dim ScaleMultiplier As Double
                    If BaseScaleFactor = 0 Then
                        ScaleMultiplier = 1
                    Else
                        ScaleMultiplier = CurrentElementViewPair.View.Scale / BaseScaleFactor
                    End If
                    InitialRawOffsetYValue *= ScaleMultiplier
                End If
            Catch
            End Try

            'We need to add the parameter and operator if more than 0
            If CurrentTagCreationProperty.OffsetYParameter = "" Then
                RawOffsetYValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetYValue)
            Else
                Dim RawOffsetYString As String = ""
                Try
                    RawOffsetYString = GT.GetParameterOrPropertyValue(CurrentElementViewPair.Elem, CurrentTagCreationProperty.OffsetYParameter, MyDoc, "Either", MyDoc)
                    If CurrentTagCreationProperty.ParametersAreDistanceType Then
                        RawOffsetYString = GT.ConvertProjectUnitsToFeet(RawOffsetYString, MyDoc)
                    End If

                    If CurrentTagCreationProperty.OffsetYOperand = "Plus" Then
                        RawOffsetYValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetYValue) + CDbl(RawOffsetYString) * CurrentTagCreationProperty.Yfactor
                    ElseIf CurrentTagCreationProperty.OffsetYOperand = "Minus" Then
                        RawOffsetYValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetYValue) - CDbl(RawOffsetYString) * CurrentTagCreationProperty.Yfactor
                    ElseIf CurrentTagCreationProperty.OffsetYOperand = "Times" Then
                        RawOffsetYValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetYValue) * CDbl(RawOffsetYString) * CurrentTagCreationProperty.Yfactor
                    ElseIf CurrentTagCreationProperty.OffsetYOperand = "Divided By" Then
                        If CDbl(RawOffsetYString) = 0 Then Throw New DivideByZeroException()
                        RawOffsetYValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetYValue) / CDbl(RawOffsetYString) * CurrentTagCreationProperty.Yfactor
                    End If
                Catch ex As Exception
                    RawOffsetYValue = ConvertSelectedUnitsToFeet(CurrentTagCreationProperty.OffsetUnits, InitialRawOffsetYValue)
                End Try
            End If
        Catch ex As Exception
            RawOffsetYValue = 0
        End Try


        'Correct for rotation to the same side
        If CurrentTagCreationProperty.RotationSameSideLimit And InitialElementRotation > Math.PI / 4 And InitialElementRotation < 3 * Math.PI / 4 Then
            If Not CornerPoint Is Nothing Then
                FinalFamilyLocation = CornerPoint
                Dim SwapValue As Double = RawOffsetXValue
                RawOffsetXValue = RawOffsetYValue
                RawOffsetYValue = -SwapValue
            Else
                'do the reverse X
                RawOffsetXValue = -RawOffsetXValue
                RawOffsetYValue = RawOffsetYValue
            End If
        ElseIf CurrentTagCreationProperty.RotationSameSideLimit And InitialElementRotation < -Math.PI / 4 And InitialElementRotation > -3 * Math.PI / 4 Then
            ' For angles strictly between -135° and -45°: with CornerPoint2 the anchor moves there
            ' and the offsets become x'=-y, y'=x, so (1,2) becomes (-2,1). Without it, only Y is
            ' negated.
            If Not CornerPoint2 Is Nothing Then
                FinalFamilyLocation = CornerPoint2
                Dim SwapValue As Double = RawOffsetXValue
                RawOffsetXValue = -RawOffsetYValue
                RawOffsetYValue = SwapValue
            Else
                'do the reverse X
                RawOffsetXValue = RawOffsetXValue
                RawOffsetYValue = -RawOffsetYValue
            End If
        End If


        'Get the final offset point assuming SpecifiedLocation as 0,0
        If CurrentElementViewPair.View.UpDirection.IsAlmostEqualTo(XYZ.BasisZ) Then
            NewTagLocation = New XYZ(FinalFamilyLocation.X, FinalFamilyLocation.Y, FinalFamilyLocation.Z + RawOffsetYValue) + RawOffsetXValue * CurrentElementViewPair.View.RightDirection
        Else
            NewTagLocation = New XYZ(FinalFamilyLocation.X + RawOffsetXValue, FinalFamilyLocation.Y + RawOffsetYValue, FinalFamilyLocation.Z)
        End If

        'Rotate around the center
        If CurrentTagCreationProperty.RelativeToRotation Then
            Dim ThirdAxe As Double = 0
            ' The half-turn is only considered with the 180° or same-side limit. Angles are
            ' rounded to 5 places, so exactly ±90° gives no flip. With the same-side limit the
            ' flip waits until the angle reaches 135°. Example: 2.0 rad gives -π with only the
            ' 180° limit, but nothing with same-side because 2.0 < 3π/4.
            If CurrentTagCreationProperty.Rotation180DegreeLimit Or CurrentTagCreationProperty.RotationSameSideLimit Then
                If Math.Round(InitialElementRotation, 5) > Math.Round(Math.PI / 2, 5) Then
                    If CurrentTagCreationProperty.RotationSameSideLimit And InitialElementRotation < 3 * Math.PI / 4 Then
                        'nothing happens
                    Else
                        ThirdAxe = -Math.PI
                    End If
                ElseIf Math.Round(InitialElementRotation, 5) < Math.Round(-Math.PI / 2, 5) Then
                    If CurrentTagCreationProperty.RotationSameSideLimit And InitialElementRotation > -3 * Math.PI / 4 Then
                        'nothing happens
                    Else
                        ThirdAxe = Math.PI
                    End If
                End If
            End If


            ' Turns the tag point by the element's own angle about the link-adjusted element
            ' location, so the offset follows the element's direction.
            Dim RRT As Transform = Transform.CreateRotationAtPoint(XYZ.BasisZ, InitialElementRotation, NewElementLocation)
            Dim newLocationPoint = RRT.OfPoint(NewTagLocation)
            NewTagLocation = newLocationPoint

            If Not ThirdAxe = 0 Then
                ' Half-turn about the view-box centre, which moves a tag past ±90° to the opposite
                ' side of the element.
                RRT = Transform.CreateRotationAtPoint(XYZ.BasisZ, ThirdAxe, ViewCenter)
                newLocationPoint = RRT.OfPoint(NewTagLocation)
                NewTagLocation = newLocationPoint
            End If


        End If

        Return NewTagLocation

    End Function

    ''' <summary>
    ''' Walks every open document's categories in order and returns the first match. A top-level
    ''' name must equal the text. A subcategory matches "Parent: Sub", so "A: B" finds subcategory B
    ''' of A. It returns Nothing when nothing matches.
    ''' </summary>
    Private Function GetCategoryFromString(CurrentCategory As String) As Category
        'this function should return the category for a selected category name and should include the
        'subcategory if applicable.
        Dim NewCategory As Category = Nothing

        'Here we need to find the selected category
        Dim OpenDoc As Document
        For Each OpenDoc In MyApp.Application.Documents
            Dim AnyCategory As Category
            For Each AnyCategory In OpenDoc.Settings.Categories
                ' Errors on one category or subcategory are swallowed so the search carries on
                ' with the next.
                Try
                    If AnyCategory.Name = CurrentCategory Then
                        'The category does not have a subcategory
                        'The TagCreationProperty.Category should be the category.name
                        NewCategory = AnyCategory
                        Return NewCategory
                    End If
                    'The category has a subcategory
                    'The TagCreationProperty.Category should be the category.name + ": " SubCategory.Name
                    Dim AnySubCat As Category
                    For Each AnySubCat In AnyCategory.SubCategories
                        Try
                            If AnyCategory.Name & ": " & AnySubCat.Name = CurrentCategory Then
                                NewCategory = AnySubCat
                                Return NewCategory
                            End If
                        Catch ex As Exception
                            Dim errstring As String = ""
                        End Try
                    Next
                Catch ex As Exception
                    Dim errstring As String = ""
                End Try
            Next
        Next

        Return NewCategory
    End Function

    ''' <summary>
    ''' The four condition rows and GroupBox6 are switched on and off together with the checkbox,
    ''' and then StartedCustomEdit is called.
    ''' </summary>
    Private Sub CheckBoxOnlyTagIf_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBoxOnlyTagIf.CheckedChanged
        'enable groupbox group based on checkbox status
        LabelParam1.Enabled = CheckBoxOnlyTagIf.Checked
        TextBoxParam1.Enabled = CheckBoxOnlyTagIf.Checked
        ComboBoxCompareOperator1.Enabled = CheckBoxOnlyTagIf.Checked
        TextBoxValueToCheck1.Enabled = CheckBoxOnlyTagIf.Checked
        LabelParam2.Enabled = CheckBoxOnlyTagIf.Checked
        TextBoxParam2.Enabled = CheckBoxOnlyTagIf.Checked
        ComboBoxCompareOperator2.Enabled = CheckBoxOnlyTagIf.Checked
        TextBoxValueToCheck2.Enabled = CheckBoxOnlyTagIf.Checked
        LabelParam3.Enabled = CheckBoxOnlyTagIf.Checked
        TextBoxParam3.Enabled = CheckBoxOnlyTagIf.Checked
        ComboBoxCompareOperator3.Enabled = CheckBoxOnlyTagIf.Checked
        TextBoxValueToCheck3.Enabled = CheckBoxOnlyTagIf.Checked
        LabelParam4.Enabled = CheckBoxOnlyTagIf.Checked
        TextBoxParam4.Enabled = CheckBoxOnlyTagIf.Checked
        ComboBoxCompareOperator4.Enabled = CheckBoxOnlyTagIf.Checked
        TextBoxValueToCheck4.Enabled = CheckBoxOnlyTagIf.Checked

        GroupBox6.Enabled = CheckBoxOnlyTagIf.Checked
        StartedCustomEdit()
    End Sub

    Private Sub CheckBoxRelativeRotation_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBoxRelativeRotation.CheckedChanged
        ' The two limit checkboxes can only be changed while relative rotation is checked.
        ' StartedCustomEdit is called after the change.
        CheckBox180degreeLimit.Enabled = CheckBoxRelativeRotation.Checked
        CheckBoxSameSideLimit.Enabled = CheckBoxRelativeRotation.Checked
        StartedCustomEdit()
    End Sub


    ''' <summary>
    ''' The input is in the selected units and is divided by the size of one foot in those units.
    ''' For example 600 "mm" gives 600/304.8 ≈ 1.9685 and 18 "inches" gives 1.5. "ft" and any
    ''' unknown unit text return the value unchanged.
    ''' </summary>
    Private Function ConvertSelectedUnitsToFeet(SelectedUnits As String, FeetInput As Double) As Double
        If SelectedUnits = "mm" Then
            Return FeetInput / 304.8
        ElseIf SelectedUnits = "cm" Then
            Return FeetInput / 30.48
        ElseIf SelectedUnits = "dm" Then
            Return FeetInput / 3.048
        ElseIf SelectedUnits = "m" Then
            Return FeetInput / 0.3048
        ElseIf SelectedUnits = "ft" Then
            Return FeetInput
        ElseIf SelectedUnits = "inches" Then
            Return FeetInput / 12
        Else
            Return FeetInput
        End If
    End Function


    Private Sub ButtonSelectSample_Click(sender As System.Object, e As System.EventArgs) Handles ButtonSelectSample.Click

    End Sub

End Class
