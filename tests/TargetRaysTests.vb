Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry
Imports Xunit

Public Class TargetRaysTests

    ' Walls facing each other at x=5 and x=-5, and a roof at z=50 that no horizontal ray reaches.
    Private Shared Function Wall(x As Double) As Surface
        ' Gives a 20 by 20 square in the plane at that x, spanning y and z from -10 to 10; its
        ' normal is Cross(y, z), which points along +x.
        Return New PlaneSurface(New Point3d(x, -10, -10), New Vector3d(0, 20, 0), New Vector3d(0, 0, 20))
    End Function

    ''' <summary>
    ''' Spans x and y from -10 to 10 with a normal of +z, so rays that stay at z=0 never reach it.
    ''' </summary>
    Private Shared ReadOnly Roof As Surface = New PlaneSurface(New Point3d(-10, -10, 50), New Vector3d(20, 0, 0), New Vector3d(0, 20, 0))

    ''' <summary>
    ''' Argument positions are input indices: 0 sources, 1 targets, 2 surfaces, 3 bounces. Each call
    ''' builds a fresh component.
    ''' </summary>
    Private Shared Function Solve(ParamArray inputs As IEnumerable()) As GH_DataAccess
        Dim access As New GH_DataAccess(inputs)
        Dim component As New Global.TargetRays.TargetRays()
        component.Solve(access)
        Return access
    End Function

    ''' <summary>
    ''' The path argument is a position in the tree's sorted branch list, not a GH_Path value; an
    ''' output left as Nothing throws here.
    ''' </summary>
    Private Shared Function Branch(Of T)(access As GH_DataAccess, output As Integer, path As Integer) As List(Of T)
        Dim tree As DataTree(Of T) = access.Output(output)
        Dim found As New List(Of T)
        For i As Integer = 0 To tree.Branch(path).Count - 1
            found.Add(tree.Item(tree.Path(path), i))
        Next
        Return found
    End Function

    <Fact>
    Public Sub HostListsTheComponent()
        Dim component As New Global.TargetRays.TargetRays()
        Assert.Equal(New Guid("2967AA43-08E0-4c06-AE9E-01495A314139"), component.ComponentGuid)
        Assert.Equal("Mosquito", component.Category)
        Assert.Equal("Vector", component.SubCategory)
        Assert.Equal(New Drawing.Size(24, 24), component.Icon_24x24.Size)
        Assert.Equal({"SourcePts", "TargetPts", "Surfaces", "Bounces"}, component.Params.Input.Select(Function(p) p.NickName))
        ' Joining the enum values gives their member names, which are lowercase in GH_ParamAccess.
        Assert.Equal("list list list item", String.Join(" ", component.Params.Input.Select(Function(p) p.Access)))
        Assert.Equal(9, component.Params.Output.Count)
        Assert.Equal({"Curves"}, component.Params.Output.Where(Function(p) Not p.Hidden).Select(Function(p) p.NickName))
    End Sub

    <Fact>
    Public Sub RaysReflectBetweenWalls()
        ' Direction (10,2,0) meets x=5 at y=1, and each reflection flips the x part. Each crossing
        ' of the 10-unit gap then adds 2 to y, giving hits at y=3 and y=5. Three bounces give
        ' three hits after the start point.
        Dim access As GH_DataAccess = Solve({New Point3d(0, 0, 0)}, {New Point3d(10, 2, 0)}, {Wall(5), Roof, Wall(-5)}, {3})

        Dim points As List(Of Point3d) = Branch(Of Point3d)(access, 0, 0)
        Assert.Equal(New Point3d(0, 0, 0), points(0))
        Assert.Equal({5.0, -5.0, 5.0}, points.Skip(1).Select(Function(p) p.X))
        Assert.Equal({1.0, 3.0, 5.0}, points.Skip(1).Select(Function(p) Math.Round(p.Y, 2)))

        Dim vectors As List(Of Vector3d) = Branch(Of Vector3d)(access, 1, 0)
        Assert.True(vectors(1).X < 0 AndAlso vectors(2).X > 0, "each reflection leaves the wall on the side it came from")
        ' These are the input positions of the surfaces hit: -1 for the start point, then Wall(5)
        ' at 0, Wall(-5) at 2, and Wall(5) at 0 again.
        Assert.Equal({-1, 0, 2, 0}, Branch(Of Integer)(access, 6, 0))
        ' The polyline has one vertex more than the four points checked above, so five.
        Assert.Equal(points.Count + 1, CType(access.Output(8), DataTree(Of Polyline)).Branch(0)(0).Count)

        Dim surfaces As DataTree(Of Surface) = access.Output(4)
        Assert.Equal({New GH_Path(1), New GH_Path(3)}, {surfaces.Path(0), surfaces.Path(1)})
        Assert.Equal(2, CType(access.Output(7), DataTree(Of Boolean)).BranchCount)
        ' Branch 0 marks steps 1 and 3 and branch 1 marks step 2, the same steps where output 6
        ' names surfaces 0 and 2.
        Assert.Equal({False, True, False, True}, Branch(Of Boolean)(access, 7, 0))
        Assert.Equal({False, False, True, False}, Branch(Of Boolean)(access, 7, 1))
    End Sub

    <Fact>
    Public Sub EmptyInputOrNoBouncesStopsEarly()
        ' An empty surface list makes the component return before setting any of the nine outputs.
        Dim empty As GH_DataAccess = Solve({New Point3d(0, 0, 0)}, {New Point3d(10, 2, 0)}, {}, {3})
        For output As Integer = 0 To 8
            Assert.Null(empty.Output(output))
        Next

        ' Zero bounces with two sources gives one branch per source, each holding only that
        ' source's start point.
        Dim still As GH_DataAccess = Solve({New Point3d(0, 0, 0), New Point3d(0, 0, 5)}, {New Point3d(10, 2, 0), New Point3d(10, 2, 5)}, {Wall(5)}, {0})
        Assert.Equal({New Point3d(0, 0, 0)}, Branch(Of Point3d)(still, 0, 0))
        Assert.Equal({New Point3d(0, 0, 5)}, Branch(Of Point3d)(still, 0, 1))
        Assert.Equal({-1}, Branch(Of Integer)(still, 6, 1))
    End Sub
End Class
