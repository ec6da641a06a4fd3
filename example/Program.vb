' Plays the host's part for TargetRays: creates the component, wires the inputs read from
' FILE into it, solves it and prints its outputs.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Module Program

    ''' <summary>
    ''' Splits on commas and parses each part in the invariant culture, so "1.5,2,3" gives (1.5, 2,
    ''' 3) on any locale; fewer than three parts throws, and parts past the third are ignored.
    ''' </summary>
    Function ParsePoint(text As String) As Point3d
        Dim xyz As Double() = Array.ConvertAll(text.Split(","c), Function(part) Double.Parse(part, Globalization.CultureInfo.InvariantCulture))
        Return New Point3d(xyz(0), xyz(1), xyz(2))
    End Function

    ' A value is a point x,y,z; a PlaneSurface, three points: corner xEdge yEdge; or a whole number.
    Function ParseValue(text As String) As Object
        Dim parts As String() = text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' Exactly three tokens make a surface, with the second and third read as edge vectors, so
        ' "0,0,0 10,0,0 0,5,0" is a 10 by 5 rectangle in the xy plane with its corner at the
        ' origin.
        If parts.Length = 3 Then Return New PlaneSurface(ParsePoint(parts(0)), CType(ParsePoint(parts(1)), Vector3d), CType(ParsePoint(parts(2)), Vector3d))
        If text.Contains(",") Then Return ParsePoint(text)
        ' Any other text must be a whole number; text that is not one throws FormatException.
        Return Integer.Parse(text)
    End Function

    Function Main(args As String()) As Integer
        Dim component As New TargetRays.TargetRays()
        Console.WriteLine("{0} ({1}): {2}", component.Name, component.NickName, component.Description)
        Console.WriteLine("Category: {0} > {1}", component.Category, component.SubCategory)
        Console.WriteLine("Guid: {0}", component.ComponentGuid)
        Console.WriteLine("Icon: {0}x{1}", component.Icon_24x24.Width, component.Icon_24x24.Height)

        ' There is one list for each registered input, in Params.Input order, so list i is what
        ' GH_DataAccess hands out for input index i.
        Dim inputs(component.Params.Input.Count - 1) As List(Of Object)
        For i As Integer = 0 To inputs.Length - 1
            inputs(i) = New List(Of Object)
        Next
        For Each line As String In IO.File.ReadAllLines(args(0))
            line = line.Trim()
            If line = "" OrElse line.StartsWith("#") Then Continue For
            ' A line is a nickname followed by its value, as in "Bounces 3"; repeating a nickname
            ' adds another item to that input's list.
            Dim nickname As String = line.Split(" "c)(0)
            Dim index As Integer = component.Params.Input.FindIndex(Function(param) param.NickName = nickname)
            If index < 0 Then
                Console.Error.WriteLine("No input is called " & nickname)
                Return 1
            End If
            inputs(index).Add(ParseValue(line.Substring(nickname.Length).Trim()))
        Next

        Dim access As New GH_DataAccess(inputs)
        component.Solve(access)

        For i As Integer = 0 To component.Params.Output.Count - 1
            Dim param As GH_Param = component.Params.Output(i)
            Console.WriteLine(param.NickName & If(param.Hidden, " (hidden)", ""))
            ' An output the component never set prints only its nickname.
            If access.Output(i) IsNot Nothing Then Console.WriteLine(access.Output(i).ToString())
        Next
        Return 0
    End Function
End Module
