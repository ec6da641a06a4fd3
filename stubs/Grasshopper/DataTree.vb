' Stand-in for Grasshopper's data trees, so that the component runs without Rhino:
' branches of items, each under a path of one index, kept in path order.

Namespace Grasshopper.Kernel.Data

    Public Class GH_Path
        Implements IComparable(Of GH_Path)

        Public ReadOnly Property Indices As Integer()

        ''' <summary>
        ''' Holds a single index; Grasshopper's GH_Path can hold several, as in {0;1}, and compares
        ''' all of them.
        ''' </summary>
        Public Sub New(index As Integer)
            Indices = {index}
        End Sub

        Public Function CompareTo(other As GH_Path) As Integer Implements IComparable(Of GH_Path).CompareTo
            Return Indices(0).CompareTo(other.Indices(0))
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As GH_Path = TryCast(obj, GH_Path)
            Return other IsNot Nothing AndAlso CompareTo(other) = 0
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Indices(0)
        End Function

        Public Overrides Function ToString() As String
            Return "{" & Indices(0) & "}"
        End Function
    End Class
End Namespace

Namespace Grasshopper

    Public Class DataTree(Of T)
        Private ReadOnly branches As New SortedList(Of Kernel.Data.GH_Path, List(Of T))

        Private Function BranchAt(path As Kernel.Data.GH_Path) As List(Of T)
            If Not branches.ContainsKey(path) Then branches.Add(path, New List(Of T))
            Return branches(path)
        End Function

        Public Sub Add(item As T, path As Kernel.Data.GH_Path)
            BranchAt(path).Add(item)
        End Sub

        Public Sub Add(item As T)
            Add(item, New Kernel.Data.GH_Path(0))
        End Sub

        ' Sets the item at that index of the branch, or appends it where the index is the count.
        Public Sub Insert(item As T, path As Kernel.Data.GH_Path, index As Integer)
            Dim branch As List(Of T) = BranchAt(path)
            If index = branch.Count Then branch.Add(item) Else branch(index) = item
        End Sub

        Default Public ReadOnly Property Item(path As Kernel.Data.GH_Path, index As Integer) As T
            Get
                Return branches(path)(index)
            End Get
        End Property

        Public Function Branch(index As Integer) As List(Of T)
            Return branches.Values(index)
        End Function

        Public Function Path(index As Integer) As Kernel.Data.GH_Path
            Return branches.Keys(index)
        End Function

        Public ReadOnly Property BranchCount As Integer
            Get
                Return branches.Count
            End Get
        End Property

        Public Function RemovePath(path As Kernel.Data.GH_Path) As Boolean
            Return branches.Remove(path)
        End Function

        ' One line a branch: {path} item | item | ...
        Public Overrides Function ToString() As String
            Dim lines As New List(Of String)
            For Each pair In branches
                lines.Add(pair.Key.ToString() & " " & String.Join(" | ", pair.Value))
            Next
            Return String.Join(Environment.NewLine, lines)
        End Function
    End Class
End Namespace
