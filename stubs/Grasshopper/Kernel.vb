' Stand-in for Grasshopper's component kernel, so that the component runs without Rhino:
' the members that TargetRays calls, and the host's side that creates, feeds and solves it.

Namespace Grasshopper.Kernel

    Public Enum GH_ParamAccess
        item
        list
        tree
    End Enum

    ' A registered parameter; the stand-in keeps no type for it, so every Register_ call adds one alike.
    Public Class GH_Param
        Public Property Name As String
        Public Property NickName As String
        Public Property Description As String
        Public Property Access As GH_ParamAccess
        Public Property Hidden As Boolean
    End Class

    Public Class GH_ComponentParamServer
        Public ReadOnly Property Input As New List(Of GH_Param)
        Public ReadOnly Property Output As New List(Of GH_Param)
    End Class

    Public MustInherit Class GH_Component
        Public ReadOnly Property Name As String
        Public ReadOnly Property NickName As String
        Public ReadOnly Property Description As String
        Public ReadOnly Property Category As String
        Public ReadOnly Property SubCategory As String
        Public ReadOnly Property Params As New GH_ComponentParamServer

        Protected Sub New(name As String, nickname As String, description As String, category As String, subCategory As String)
            Me.Name = name
            Me.NickName = nickname
            Me.Description = description
            Me.Category = category
            Me.SubCategory = subCategory
            RegisterInputParams(New GH_InputParamManager(Params.Input))
            RegisterOutputParams(New GH_OutputParamManager(Params.Output))
        End Sub

        Public MustOverride ReadOnly Property ComponentGuid As Guid
        Protected MustOverride Sub RegisterInputParams(pManager As GH_InputParamManager)
        Protected MustOverride Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        Protected MustOverride Sub SolveInstance(DA As IGH_DataAccess)

        Protected Overridable ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Icon_24x24 As Drawing.Bitmap
            Get
                Return Icon
            End Get
        End Property

        ' The host's call: solve the component on the inputs that DA hands in.
        Public Sub Solve(DA As IGH_DataAccess)
            ' Runs SolveInstance once; Grasshopper may run it many times in one solution, once for
            ' each item when an item-access input holds several.
            SolveInstance(DA)
        End Sub

        Public Class GH_InputParamManager
            Private ReadOnly params As List(Of GH_Param)

            Friend Sub New(params As List(Of GH_Param))
                Me.params = params
            End Sub

            Public Sub Register_PointParam(name As String, nickname As String, description As String, access As GH_ParamAccess)
                params.Add(New GH_Param With {.Name = name, .NickName = nickname, .Description = description, .Access = access})
            End Sub

            Public Sub Register_SurfaceParam(name As String, nickname As String, description As String, access As GH_ParamAccess)
                Register_PointParam(name, nickname, description, access)
            End Sub

            Public Sub Register_IntegerParam(name As String, nickname As String, description As String)
                Register_PointParam(name, nickname, description, GH_ParamAccess.item)
            End Sub
        End Class

        Public Class GH_OutputParamManager
            Private ReadOnly params As List(Of GH_Param)

            Friend Sub New(params As List(Of GH_Param))
                Me.params = params
            End Sub

            Public Sub Register_PointParam(name As String, nickname As String, description As String)
                params.Add(New GH_Param With {.Name = name, .NickName = nickname, .Description = description})
            End Sub

            Public Sub Register_VectorParam(name As String, nickname As String, description As String)
                Register_PointParam(name, nickname, description)
            End Sub

            Public Sub Register_SurfaceParam(name As String, nickname As String, description As String)
                Register_PointParam(name, nickname, description)
            End Sub

            Public Sub Register_IntegerParam(name As String, nickname As String, description As String)
                Register_PointParam(name, nickname, description)
            End Sub

            Public Sub Register_BooleanParam(name As String, nickname As String, description As String)
                Register_PointParam(name, nickname, description)
            End Sub

            Public Sub Register_CurveParam(name As String, nickname As String, description As String)
                Register_PointParam(name, nickname, description)
            End Sub

            ' Hides that output from preview.
            Public Sub HideParameter(index As Integer)
                params(index).Hidden = True
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Has only three members; Grasshopper's IGH_DataAccess also has SetData, SetDataList,
    ''' GetDataTree and more.
    ''' </summary>
    Public Interface IGH_DataAccess
        Function GetDataList(Of T)(index As Integer, list As List(Of T)) As Boolean
        Function GetData(Of T)(index As Integer, ByRef destination As T) As Boolean
        Function SetDataTree(index As Integer, tree As Object) As Boolean
    End Interface

    ' The host's data access: each input's items by input index, each output's tree read back.
    Public Class GH_DataAccess
        Implements IGH_DataAccess

        Private ReadOnly inputs As IEnumerable()
        Private ReadOnly outputs As New Dictionary(Of Integer, Object)

        Public Sub New(ParamArray inputs As IEnumerable())
            Me.inputs = inputs
        End Sub

        Private Function Items(index As Integer) As List(Of Object)
            Dim found As New List(Of Object)
            If index < inputs.Length AndAlso inputs(index) IsNot Nothing Then
                For Each item As Object In inputs(index)
                    found.Add(item)
                Next
            End If
            Return found
        End Function

        Public Function GetDataList(Of T)(index As Integer, list As List(Of T)) As Boolean Implements IGH_DataAccess.GetDataList
            Dim found As List(Of Object) = Items(index)
            For Each item As Object In found
                list.Add(CType(item, T))
            Next
            Return found.Count > 0
        End Function

        Public Function GetData(Of T)(index As Integer, ByRef destination As T) As Boolean Implements IGH_DataAccess.GetData
            Dim found As List(Of Object) = Items(index)
            If found.Count = 0 Then Return False
            destination = CType(found(0), T)
            Return True
        End Function

        Public Function SetDataTree(index As Integer, tree As Object) As Boolean Implements IGH_DataAccess.SetDataTree
            outputs(index) = tree
            Return True
        End Function

        ' The tree that the component set on that output, or Nothing.
        Public Function Output(index As Integer) As Object
            Dim tree As Object = Nothing
            outputs.TryGetValue(index, tree)
            Return tree
        End Function
    End Class
End Namespace
