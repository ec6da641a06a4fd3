' Defines a Grasshopper component that traces a ray from each source point toward the target point
' with the same list index, then reflects it off a list of surfaces for a chosen number of
' bounces. SolveInstance reads the four inputs and seeds one data-tree branch per source with its
' start point, direction vector, start normal and UV, and a surface index of -1. It then
' repeatedly tests every segment of every branch against every surface, inserting a shortened
' segment and its reflection wherever a new hit is found. Afterwards it culls surfaces no ray hit,
' builds a per-surface match pattern, and turns each branch's segment ends into a polyline. The
' nine output trees are written by position in the order registered in RegisterOutputParams, so
' the two must change together.
Imports System
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect
Imports Grasshopper
Imports Grasshopper.Kernel.Data
Imports System.Drawing
Imports Rhino.Display
Imports Grasshopper.Kernel

Public Class TargetRays
    Inherits Grasshopper.Kernel.GH_Component

    '========================================================================================
    '== Instantiate Component 'TargetRays'
    '========================================================================================
    Sub New()
        ' Registers the name, nickname, description, and the category and subcategory tabs under
        ' which the component appears.
        MyBase.New("TargetRays", "TargetRays", _
            "Calculates Reflections From Target Points by Jordan", "Mosquito", "Vector")

    End Sub
    Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Grasshopper uses this fixed GUID to identify the component in saved definitions, so
            ' changing it would break existing files that use it.
            Dim guid As New System.Guid("2967AA43-08E0-4c06-AE9E-01495A314139")
            Return guid
        End Get
    End Property
    '========================================================================================
    '== Register Input Params for 'TargetRays'
    '========================================================================================
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_PointParam("Point3D", "SourcePts", "Start Points For Vectors", GH_ParamAccess.list)
        pManager.Register_PointParam("Point3D", "TargetPts", "End Points For Vectors", GH_ParamAccess.list)
        pManager.Register_SurfaceParam("Surface", "Surfaces", "Surface For Reflections", GH_ParamAccess.list)
        ' Bounces is registered with item access, so it arrives as one integer rather than a list.
        pManager.Register_IntegerParam("Integer", "Bounces", "Number of Bounces to Calculate")
    End Sub
    '========================================================================================
    '== Register Output Params for 'TargetRays'
    '========================================================================================
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_PointParam("Point3d", "Points", "Ray Path Points")
        pManager.Register_VectorParam("Vector3d", "Vectors", "Ray Vectors")
        pManager.Register_VectorParam("Vector3d", "Normals", "Ray CSX Normals")
        pManager.Register_PointParam("Point3d", "UVs", "Ray CSX UVs")
        pManager.Register_SurfaceParam("Surface", "Srfs", "All Reflection Surfaces")
        pManager.Register_PointParam("Point3d", "SrfUVs", "UVs of Reflection Intersections for Eval")
        pManager.Register_IntegerParam("Integer", "SrfInd", "Index of each surface for the above lists")
        pManager.Register_BooleanParam("Boolean", "SrfCull", "Cull Pattern for finding relative surfaces on Lists")
        pManager.Register_CurveParam("Curve", "Curves", "Polylines from relection vectors")
        ' Hiding outputs 0 to 7 turns off their viewport preview, so only output 8, the polylines,
        ' is drawn by default.
        pManager.HideParameter(0)
        pManager.HideParameter(1)
        pManager.HideParameter(2)
        pManager.HideParameter(3)
        pManager.HideParameter(4)
        pManager.HideParameter(5)
        pManager.HideParameter(6)
        pManager.HideParameter(7)
    End Sub
    '========================================================================================
    '== Solve Instance For 'TargetRays'
    '========================================================================================
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        Dim PtsA As New List(Of Point3d)
        Dim PtsB As New List(Of Point3d)
        Dim Sfs As List(Of Surface)
        Dim vec As Vector3d
        Dim Vecs As New List(Of Vector3d)
        Dim StartPts As New List(Of Point3d)
        Dim StartNormals As New List(Of Vector3d)
        Dim Bounces As Integer
        Dim VecLs As DataTree(Of Vector3d)
        Dim StartUVs As New List(Of Point3d)
        Dim UVs As DataTree(Of Point3d)
        Dim VecNorms As DataTree(Of Vector3d)
        Dim Pts As DataTree(Of Point3d)
        Dim PolyLns As DataTree(Of Polyline)
        Dim SrfInd As DataTree(Of Integer)
        Dim SrfCull As DataTree(Of Boolean)
        Dim Srfs As DataTree(Of Surface)
        Dim UVpts As DataTree(Of Point3d)
        Dim RayPtsT As DataTree(Of Point3d)
        Dim SrfHit As DataTree(Of Boolean)
        Sfs = New List(Of Surface)
        Bounces = 0
        Dim i As Integer
        Dim PtADum As Point3d
        Dim PtBDum As Point3d
        Dim bounce As Integer
        Dim rayVec As Vector3d
        Dim startOffset As Vector3d
        Dim crv_int As Rhino.Geometry.Intersect.CurveIntersections
        Dim entryIndex As Integer
        Dim crvtest As Curve
        Dim rayLine As Line
        Dim srfX As Surface
        Dim onPath As Boolean
        Dim U As Double
        Dim V As Double
        Dim pt_UV As Point3d
        Dim pointIndex As Integer
        Dim LineRevDum As Line
        Dim VecDumRev As Vector3d
        Dim LineDum As Line
        Dim roundedUV As Point3d
        Dim vertexIndex As Integer
        Dim srfIndex As Integer
        Dim PointAdum As Point3d
        Dim pathIndex As Integer
        Dim rayPoly As Polyline
        Dim PointBdum As Point3d
        Dim segmentIndex As Integer
        Dim VecDumAdd As Vector3d

        '== Data Retrieval==

        If Not DA.GetDataList(Of Point3d)(0, PtsA) Then Return
        ' Any missing input ends the solve with no outputs set.
        If Not DA.GetDataList(Of Point3d)(1, PtsB) Then Return
        If Not DA.GetDataList(Of Surface)(2, Sfs) Then Return
        ' With Bounces at zero or below, the bounce loop never runs, and each polyline is just the
        ' source point and source plus vector, which is the target.
        If Not DA.GetData(Of Integer)(3, Bounces) Then Return

        '== Set Generic Dat Trees and Vars ==

        Pts = New DataTree(Of Point3d)
        VecLs = New DataTree(Of Vector3d)
        VecNorms = New DataTree(Of Vector3d)
        UVs = New DataTree(Of Point3d)
        UVpts = New DataTree(Of Point3d)
        Srfs = New DataTree(Of Surface)
        PolyLns = New DataTree(Of Polyline)
        SrfInd = New DataTree(Of Integer)
        SrfCull = New DataTree(Of Boolean)

        '== Base Ray ==

        '== Sort Base Points Into Vectors ==

        For i = 0 To Sfs.Count - 1
            ' Surface branches start at path 1, while SrfHit branches start at 0, so the cull
            ' below removes path pathIndex + 1.
            Srfs.Add(Sfs.Item(i), New GH_Path(i + 1))
        Next

        StartPts = New List(Of Point3d)
        StartNormals = New List(Of Vector3d)
        Vecs = New List(Of Vector3d)
        StartUVs = New List(Of Point3d)

        ' PtsB is read at the same index as PtsA, so it must hold at least as many points as PtsA;
        ' extra target points are ignored.
        For pathIndex = 0 To PtsA.Count-1
            PointAdum = PtsA(pathIndex)
            PtBDum = PtsB(pathIndex)
            vec = New Vector3d(PtBDum.X - PointAdum.X, PtBDum.Y - PointAdum.Y, PtBDum.Z - PointAdum.Z)
            Vecs.Add(vec)
            StartPts.Add(PointAdum)
            ' The start normal is the source point's own coordinates cast to a vector, not a
            ' surface normal.
            StartNormals.Add(CType(PointAdum, Vector3d))
            ' The first UV entry is an origin placeholder, and SrfInd gets -1 at the source to
            ' mean no surface.
            StartUVs.Add(New Point3d(0, 0, 0))
        Next

        ' Each source gets its own branch path {pathIndex}, and that same path is used in every
        ' per-ray tree (VecLs, Pts, VecNorms, UVs, SrfInd), so their entries stay aligned by
        ' index.
        For pathIndex = 0 To Vecs.Count-1
            VecLs.Add(Vecs.Item(pathIndex), New GH_Path(pathIndex))
            Pts.Add(StartPts.Item(pathIndex), New GH_Path(pathIndex))
            VecNorms.Add(StartNormals.Item(pathIndex), New GH_Path(pathIndex))
            UVs.Add(StartUVs.Item(pathIndex), New GH_Path(pathIndex))
            SrfInd.Add(-1, New GH_Path(pathIndex))
        Next

        ' One SrfHit branch per surface, at paths starting from {0}, each beginning with False
        ' until a ray hits that surface.
        SrfHit = New DataTree(Of Boolean)
        For pathIndex = 0 To Sfs.Count-1
            SrfHit.Add(False, New GH_Path(pathIndex))
        Next
        ' VB evaluates a For loop's upper bound once, so segments inserted during one pass are
        ' only visited on the next bounce pass; each pass can therefore add one more reflection
        ' per branch.
        For bounce = 1 To Bounces
            For pathIndex = 0 To VecLs.BranchCount - 1
                For segmentIndex = 0 To VecLs.Branch(pathIndex).Count - 1
                    For srfIndex = 0 To Sfs.Count - 1

                        '== Adjust Vector Size And Rays To Target, Find Surfaces along Vector and Attributes==

                        rayVec = VecLs.Item(New GH_Path(pathIndex), segmentIndex)
                        rayVec.Unitize()
                        ' The direction is unitized and scaled to a million units so the test line
                        ' reaches any surface along the segment's direction, regardless of the
                        ' stored segment's length.
                        rayVec *= 1000000
                        startOffset = VecLs.Item(New GH_Path(pathIndex), segmentIndex)
                        startOffset.Unitize()
                        ' The line starts 0.01 units along the direction from the segment's point,
                        ' so it does not immediately intersect the surface that point lies on.
                        startOffset /= 100
                        rayLine = New Line(Pts.Item(New GH_Path(pathIndex), segmentIndex) + startOffset, rayVec)
                        crvtest = rayLine.ToNurbsCurve
                        srfX = Sfs.Item(srfIndex)
                        ' Only the first intersection event returned is used below; a null or
                        ' empty result leaves all trees unchanged for this surface.
                        crv_int = Rhino.Geometry.Intersect.Intersection.CurveSurface(crvtest, srfX, 0.0001, 0.0001)

                        If (crv_int Is Nothing) OrElse (crv_int.Count = 0) Then
                        Else
                            U = 0
                            V = 0
                            ' ClosestPoint finds the surface parameters of the hit, which are then
                            ' rounded to four decimals before evaluating the point.
                            srfX.ClosestPoint(crv_int.Item(0).PointA, U, V)
                            U = Math.Round(U, 4)
                            V = Math.Round(V, 4)
                            pt_UV = srfX.PointAt(U, V)
                            onPath = False
                            For pointIndex = 0 To Pts.Branch(pathIndex).Count - 1
                                ' An exact match against any point already in this branch marks
                                ' the hit as already recorded, so the same surface point is not
                                ' added twice to one ray path.
                                If Pts.Item(New GH_Path(pathIndex), pointIndex) = pt_UV Then onPath = True
                            Next
                            If Not onPath Then
                                ' Index 0 of surface srfIndex's branch becomes True once that
                                ' surface is hit by any ray.
                                SrfHit.Insert(True, New GH_Path(srfIndex), 0)
                                ' LineDum's length is the distance from the segment start to the
                                ' hit, and LineRevDum's length is the current segment's length. A
                                ' hit nearer than the segment's current end, or any hit on the
                                ' branch's last (open-ended) segment, is accepted.
                                LineDum = New Line(New Point3d(0, 0, 0), New Vector3d(crv_int.Item(0).PointA.X - Pts.Item(New GH_Path(pathIndex), segmentIndex).X, crv_int.Item(0).PointA.Y - Pts.Item(New GH_Path(pathIndex), segmentIndex).Y, crv_int.Item(0).PointA.Z - Pts.Item(New GH_Path(pathIndex), segmentIndex).Z))
                                LineRevDum = New Line(New Point3d(0, 0, 0), VecLs.Item(New GH_Path(pathIndex), segmentIndex))
                                If (LineDum.Length < LineRevDum.Length) Or VecLs.Branch(pathIndex).Count - 1 = segmentIndex Then
                                  ' This segment is shortened to end at the hit, and the
                                  ' reflected segment, point, normal, UV and surface index are
                                  ' stored at segmentIndex + 1.
                                  VecLs.Insert(New Vector3d(crv_int.Item(0).PointA.X - Pts.Item(New GH_Path(pathIndex), segmentIndex).X, crv_int.Item(0).PointA.Y - Pts.Item(New GH_Path(pathIndex), segmentIndex).Y, crv_int.Item(0).PointA.Z - Pts.Item(New GH_Path(pathIndex), segmentIndex).Z), New GH_Path(pathIndex), segmentIndex)
                                  VecDumRev = New Vector3d(Pts.Item(New GH_Path(pathIndex), segmentIndex).X - crv_int.Item(0).PointA.X, Pts.Item(New GH_Path(pathIndex), segmentIndex).Y - crv_int.Item(0).PointA.Y, Pts.Item(New GH_Path(pathIndex), segmentIndex).Z - crv_int.Item(0).PointA.Z)
                                  ' Rotating the vector that points back toward the ray start
                                  ' by pi radians (a half turn) about the
                                  ' surface normal mirrors it into the reflected direction for
                                  ' the next bounce.
                                  VecDumRev.Rotate(Math.PI, srfX.NormalAt(U, V))
                                  ' For example, an incoming direction (1,0,-1) meeting a surface
                                  ' with normal (0,0,1) gives a back vector (-1,0,1); the half
                                  ' turn maps it to (1,0,1), keeping its length equal to the
                                  ' distance to the hit.
                                  VecLs.Insert(VecDumRev, New GH_Path(pathIndex), segmentIndex + 1)
                                  ' The stored point is evaluated at the rounded UV, so it may sit
                                  ' slightly off the exact intersection that the segment vectors
                                  ' were built from.
                                  Pts.Insert(pt_UV, New GH_Path(pathIndex), segmentIndex + 1)
                                  VecNorms.Insert(srfX.NormalAt(U, V), New GH_Path(pathIndex), segmentIndex + 1)
                                  roundedUV = New Point3d(U, V, 0)
                                  UVs.Insert(roundedUV, New GH_Path(pathIndex), segmentIndex + 1)
                                  SrfInd.Insert(srfIndex, New GH_Path(pathIndex), segmentIndex + 1)
                                  ' UVpts is grouped by the surface's list index at path
                                  ' {srfIndex}, with no offset, collecting one rounded UV for each
                                  ' accepted hit on that surface.
                                  UVpts.Add(roundedUV, New GH_Path(srfIndex))
                               End If
                            End If
                        End If

                        '== Finished ==

                    Next
                Next
            Next
        Next
        ' SrfHit branch k reports surface k and Srfs keeps that surface at path {k+1}. For
        ' example, if only surfaces 0 and 2 were hit with three inputs, Srfs keeps paths {1} and
        ' {3}.
        For pathIndex = 0 To SrfHit.BranchCount - 1
            If Not SrfHit.Item(New GH_Path(pathIndex), 0) Then
                Srfs.RemovePath(New GH_Path(pathIndex + 1))
            End If
        Next

        ' For every SrfInd entry of every ray, in order, each remaining surface branch receives
        ' one Boolean, so all SrfCull branches end up the same length as the total number of
        ' SrfInd entries.
        For pathIndex = 0 To SrfInd.BranchCount - 1
            For entryIndex = 0 To SrfInd.Branch(pathIndex).Count - 1
                For srfIndex = 0 To Srfs.BranchCount - 1
                    ' The surface index is recovered by subtracting 1 from the first path index.
                    ' Continuing the example, an entry of 2 adds False to SrfCull {0} and True to
                    ' SrfCull {1}; source entries of -1 never match.
                    If Srfs.Path(srfIndex).Indices(0) - 1 = SrfInd.Item(New GH_Path(pathIndex), entryIndex) Then
                        ' SrfCull branches are numbered by position among the surviving surfaces,
                        ' not by original surface index.
                        SrfCull.Add(True, New GH_Path(srfIndex))
                    Else
                        SrfCull.Add(False, New GH_Path(srfIndex))
                    End If
                Next
            Next
        Next

        ' Each polyline starts from its branch's first point, which is the source point.
        RayPtsT = New DataTree(Of Point3d)
        For pathIndex = 0 To Pts.BranchCount - 1
            RayPtsT.Add(Pts.Item(New GH_Path(pathIndex), 0), New GH_Path(pathIndex))
        Next

        For pathIndex = 0 To Pts.BranchCount - 1
            For vertexIndex = 0 To Pts.Branch(pathIndex).Count - 1
                PtADum = Pts.Item(New GH_Path(pathIndex), vertexIndex)
                VecDumAdd = VecLs.Item(New GH_Path(pathIndex), vertexIndex)
                ' Each segment end is its start point plus its stored vector, so the polyline runs
                ' through every segment end in branch order.
                PointBdum = New Point3d(PtADum.X + VecDumAdd.X, PtADum.Y + VecDumAdd.Y, PtADum.Z + VecDumAdd.Z)
                RayPtsT.Add(PointBdum, New GH_Path(pathIndex))
            Next
            ' The polyline is built from the whole accumulated branch, so it has one more vertex
            ' than the branch has segments.
            rayPoly = New Polyline(RayPtsT.Branch(pathIndex))
            PolyLns.Add(rayPoly)
        Next
        ' Output indices match the registration order in RegisterOutputParams, from 0 for Points
        ' through 8 for Curves.
        DA.SetDataTree(0, Pts)
        DA.SetDataTree(1, VecLs)
        DA.SetDataTree(2, VecNorms)
        DA.SetDataTree(3, UVs)
        DA.SetDataTree(4, Srfs)
        DA.SetDataTree(5, UVpts)
        DA.SetDataTree(6, SrfInd)
        DA.SetDataTree(7, SrfCull)
        DA.SetDataTree(8, PolyLns)

    End Sub
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            ' The 24-pixel icon shown on the component is loaded from the project's resources.
            Return My.Resources.Target24
        End Get

    End Property
End Class
