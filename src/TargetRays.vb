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
        MyBase.New("TargetRays", "TargetRays", _
            "Calculates Reflections From Target Points by Jordan", "Mosquito", "Vector")

    End Sub
    Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Saved definitions find the component by this GUID, so it must not change.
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
        ' Outputs 0 to 7 are hidden from preview, and only Curves is drawn.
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
        Dim VecPtA As New List(Of Point3d)
        Dim VecPtB As New List(Of Vector3d)
        Dim int As Integer
        Dim VecLs As DataTree(Of Vector3d)
        Dim NoEnds As New List(Of Point3d)
        Dim VecPts As DataTree(Of Point3d)
        Dim VecNorms As DataTree(Of Vector3d)
        Dim Pts As DataTree(Of Point3d)
        Dim PolyLns As DataTree(Of Polyline)
        Dim Ints As DataTree(Of Integer)
        Dim Pthb As DataTree(Of Boolean)
        Dim Srfs As DataTree(Of Surface)
        Dim UVpts As DataTree(Of Point3d)
        Dim RayPtsT As DataTree(Of Point3d)
        Dim Trues As DataTree(Of Boolean)
        Sfs = New List(Of Surface)
        int = 0
        Dim i As Integer
        Dim PtADum As Point3d
        Dim PtBDum As Point3d
        Dim int4 As Integer
        Dim vect As Vector3d
        Dim vect2 As Vector3d
        Dim crv_int As Rhino.Geometry.Intersect.CurveIntersections
        Dim int6 As Integer
        Dim crvtest As Curve
        Dim rayLine As Line
        Dim srfX As Surface
        Dim val As Boolean
        Dim U As Double
        Dim V As Double
        Dim pt_UV As Point3d
        Dim int3 As Integer
        Dim LineRevDum As Line
        Dim VecDumRev As Vector3d
        Dim LineDum As Line
        Dim newround As Point3d
        Dim int7 As Integer
        Dim int11 As Integer
        Dim PointBdum As Point3d
        Dim int5 As Integer
        Dim rayPoly As Polyline
        Dim PointBdum2 As Point3d
        Dim int21 As Integer
        Dim VecDumAdd As Vector3d

        '== Data Retrieval==

        If Not DA.GetDataList(Of Point3d)(0, PtsA) Then Return
        If Not DA.GetDataList(Of Point3d)(1, PtsB) Then Return
        If Not DA.GetDataList(Of Surface)(2, Sfs) Then Return
        If Not DA.GetData(Of Integer)(3, int) Then Return

        '== Set Generic Dat Trees and Vars ==

        Pts = New DataTree(Of Point3d)
        VecLs = New DataTree(Of Vector3d)
        VecNorms = New DataTree(Of Vector3d)
        VecPts = New DataTree(Of Point3d)
        UVpts = New DataTree(Of Point3d)
        Srfs = New DataTree(Of Surface)
        PolyLns = New DataTree(Of Polyline)
        Ints = New DataTree(Of Integer)
        Pthb = New DataTree(Of Boolean)

        '== Base Ray ==

        '== Sort Base Points Into Vectors ==

        For i = 0 To Sfs.Count - 1
            ' Surface branches start at path 1, while Trues branches start at 0, so the cull
            ' below removes path int5 + 1.
            Srfs.Add(Sfs.Item(i), New GH_Path(i + 1))
        Next

        VecPtA = New List(Of Point3d)
        VecPtB = New List(Of Vector3d)
        Vecs = New List(Of Vector3d)
        NoEnds = New List(Of Point3d)

        For int5 = 0 To PtsA.Count-1
            PointBdum = PtsA(int5)
            ' PtsB is read with the PtsA index, so it must have at least as many points as
            ' PtsA.
            PtBDum = PtsB(int5)
            vec = New Vector3d(PtBDum.X - PointBdum.X, PtBDum.Y - PointBdum.Y, PtBDum.Z - PointBdum.Z)
            Vecs.Add(vec)
            VecPtA.Add(PointBdum)
            ' The first normal entry of each path holds the source point as a vector, not a
            ' normal.
            VecPtB.Add(CType(PointBdum, Vector3d))
            ' The first UV entry is an origin placeholder, and Ints gets -1 at the source to
            ' mean no surface.
            NoEnds.Add(New Point3d(0, 0, 0))
        Next

        For int5 = 0 To Vecs.Count-1
            VecLs.Add(Vecs.Item(int5), New GH_Path(int5))
            Pts.Add(VecPtA.Item(int5), New GH_Path(int5))
            VecNorms.Add(VecPtB.Item(int5), New GH_Path(int5))
            VecPts.Add(NoEnds.Item(int5), New GH_Path(int5))
            Ints.Add(-1, New GH_Path(int5))
        Next

        Trues = New DataTree(Of Boolean)
        For int5 = 0 To Sfs.Count-1
            Trues.Add(False, New GH_Path(int5))
        Next
        ' When Bounces is 0 or negative the loop does not run, and each path keeps only its
        ' source entry.
        For int4 = 1 To int
            For int5 = 0 To VecLs.BranchCount - 1
                ' VB fixes the upper bound when the loop starts, so entries added during this
                ' bounce are only visited on the next one.
                For int21 = 0 To VecLs.Branch(int5).Count - 1
                    For int11 = 0 To Sfs.Count - 1

                        '== Adjust Vector Size And Rays To Target, Find Surfaces along Vector and Attributes==

                        vect = VecLs.Item(New GH_Path(int5), int21)
                        vect.Unitize()
                        ' Stretching the unit direction to 1,000,000 units makes the test line
                        ' reach past the geometry, so hits beyond the current target are still
                        ' found.
                        vect *= 1000000
                        vect2 = VecLs.Item(New GH_Path(int5), int21)
                        vect2.Unitize()
                        ' Moving the start 0.01 along the ray keeps a start point lying on the
                        ' surface just hit from being found again as a new hit.
                        vect2 /= 100
                        rayLine = New Line(Pts.Item(New GH_Path(int5), int21) + vect2, vect)
                        crvtest = rayLine.ToNurbsCurve
                        srfX = Sfs.Item(int11)
                        crv_int = Rhino.Geometry.Intersect.Intersection.CurveSurface(crvtest, srfX, 0.0001, 0.0001)

                        ' With no intersection, every tree is left unchanged for this surface.
                        If (crv_int Is Nothing) OrElse (crv_int.Count = 0) Then
                        Else
                            U = 0
                            V = 0
                            srfX.ClosestPoint(crv_int.Item(0).PointA, U, V)
                            ' UVs are rounded to 4 places so that repeat hits evaluate to the
                            ' same point and the exact equality test below can match them.
                            U = Math.Round(U, 4)
                            V = Math.Round(V, 4)
                            ' The stored path point is the surface point at the rounded UV
                            ' rather than the exact intersection point.
                            pt_UV = srfX.PointAt(U, V)
                            val = False
                            For int3 = 0 To Pts.Branch(int5).Count - 1
                                ' A hit whose surface point already lies on this path is
                                ' ignored, so a ray cannot bounce twice off the same spot.
                                If Pts.Item(New GH_Path(int5), int3) = pt_UV Then val = True
                            Next
                            If Not val Then
                                ' Index 0 of surface int11's branch becomes True once that
                                ' surface is hit by any ray.
                                Trues.Insert(True, New GH_Path(int11), 0)
                                LineDum = New Line(New Point3d(0, 0, 0), New Vector3d(crv_int.Item(0).PointA.X - Pts.Item(New GH_Path(int5), int21).X, crv_int.Item(0).PointA.Y - Pts.Item(New GH_Path(int5), int21).Y, crv_int.Item(0).PointA.Z - Pts.Item(New GH_Path(int5), int21).Z))
                                LineRevDum = New Line(New Point3d(0, 0, 0), VecLs.Item(New GH_Path(int5), int21))
                                ' A new hit replaces the current segment only if it is nearer
                                ' than that segment's end, or if this entry is the last one on
                                ' the path, which adds the next bounce.
                                If (LineDum.Length < LineRevDum.Length) Or VecLs.Branch(int5).Count - 1 = int21 Then
                                  ' This segment is shortened to end at the hit, and the
                                  ' reflected segment, point, normal, UV and surface index are
                                  ' stored at int21 + 1.
                                  VecLs.Insert(New Vector3d(crv_int.Item(0).PointA.X - Pts.Item(New GH_Path(int5), int21).X, crv_int.Item(0).PointA.Y - Pts.Item(New GH_Path(int5), int21).Y, crv_int.Item(0).PointA.Z - Pts.Item(New GH_Path(int5), int21).Z), New GH_Path(int5), int21)
                                  VecDumRev = New Vector3d(Pts.Item(New GH_Path(int5), int21).X - crv_int.Item(0).PointA.X, Pts.Item(New GH_Path(int5), int21).Y - crv_int.Item(0).PointA.Y, Pts.Item(New GH_Path(int5), int21).Z - crv_int.Item(0).PointA.Z)
                                  ' Rotating the vector that points back toward the ray start
                                  ' by pi radians (a half turn) about the
                                  ' surface normal mirrors it into the reflected direction for
                                  ' the next bounce.
                                  VecDumRev.Rotate(Math.PI, srfX.NormalAt(U, V))
                                  VecLs.Insert(VecDumRev, New GH_Path(int5), int21 + 1)
                                  Pts.Insert(pt_UV, New GH_Path(int5), int21 + 1)
                                  VecNorms.Insert(srfX.NormalAt(U, V), New GH_Path(int5), int21 + 1)
                                  newround = New Point3d(U, V, 0)
                                  VecPts.Insert(newround, New GH_Path(int5), int21 + 1)
                                  Ints.Insert(int11, New GH_Path(int5), int21 + 1)
                                  UVpts.Add(newround, New GH_Path(int11))
                               End If
                            End If
                        End If

                        '== Finished ==

                    Next
                Next
            Next
        Next
        For int5 = 0 To Trues.BranchCount - 1
            If Not Trues.Item(New GH_Path(int5), 0) Then
                Srfs.RemovePath(New GH_Path(int5 + 1))
            End If
        Next

        For int5 = 0 To Ints.BranchCount - 1
            For int6 = 0 To Ints.Branch(int5).Count - 1
                For int11 = 0 To Srfs.BranchCount - 1
                    If Srfs.Path(int11).Indices(0) - 1 = Ints.Item(New GH_Path(int5), int6) Then
                        Pthb.Add(True, New GH_Path(int11))
                    Else
                        Pthb.Add(False, New GH_Path(int11))
                    End If
                Next
            Next
        Next

        RayPtsT = New DataTree(Of Point3d)
        ' Each polyline starts at the path's first point, the source.
        For int5 = 0 To Pts.BranchCount - 1
            RayPtsT.Add(Pts.Item(New GH_Path(int5), 0), New GH_Path(int5))
        Next

        For int5 = 0 To Pts.BranchCount - 1
            For int7 = 0 To Pts.Branch(int5).Count - 1
                PtADum = Pts.Item(New GH_Path(int5), int7)
                VecDumAdd = VecLs.Item(New GH_Path(int5), int7)
                ' Each later vertex is the path point plus its vector, which is the end of
                ' that segment.
                PointBdum2 = New Point3d(PtADum.X + VecDumAdd.X, PtADum.Y + VecDumAdd.Y, PtADum.Z + VecDumAdd.Z)
                RayPtsT.Add(PointBdum2, New GH_Path(int5))
            Next
            rayPoly = New Polyline(RayPtsT.Branch(int5))
            ' Added without a path, so all polylines go to the default branch.
            PolyLns.Add(rayPoly)
        Next
        DA.SetDataTree(0, Pts)
        DA.SetDataTree(1, VecLs)
        DA.SetDataTree(2, VecNorms)
        DA.SetDataTree(3, VecPts)
        DA.SetDataTree(4, Srfs)
        DA.SetDataTree(5, UVpts)
        DA.SetDataTree(6, Ints)
        DA.SetDataTree(7, Pthb)
        DA.SetDataTree(8, PolyLns)

    End Sub
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Target24
        End Get

    End Property
End Class
