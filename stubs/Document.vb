' Stand-in for the CAD host's add-in API: the CAD program is not to be had, so a document here is
' only its drawings, and a drawing only its shapes, each shape a plain object of its type's class.
Namespace RootPro.RootProCAD

    Public Class Document
        Public ReadOnly Property Drawings As New DrawingCollection()
    End Class

    Public Class DrawingCollection
        Inherits List(Of Drawing)
    End Class

    Public Class Drawing
        Public ReadOnly Property Shapes As New ShapeCollection()
    End Class

    Public Class ShapeCollection
        Inherits List(Of Shape)

        ''' <summary>The shape after this one: Nothing gives the first, the last gives Nothing.</summary>
        Public Function GetNextShape(ByVal shape As Shape) As Shape
            Dim index As Integer = If(shape Is Nothing, 0, IndexOf(shape) + 1)
            Return If(index < Count, Item(index), Nothing)
        End Function

    End Class

    Public MustInherit Class Shape
    End Class

    Public Class PointMarkerShapeClass : Inherits Shape : End Class
    Public Class LineShapeClass : Inherits Shape : End Class
    Public Class PolylineShapeClass : Inherits Shape : End Class
    Public Class CircleShapeClass : Inherits Shape : End Class
    Public Class ArcShapeClass : Inherits Shape : End Class
    Public Class EllipseShapeClass : Inherits Shape : End Class
    Public Class EllipseArcShapeClass : Inherits Shape : End Class
    Public Class InfiniteLineShapeClass : Inherits Shape : End Class
    Public Class HalfInfiniteLineShapeClass : Inherits Shape : End Class
    Public Class BSplineCurveShapeClass : Inherits Shape : End Class
    Public Class TextShapeClass : Inherits Shape : End Class
    Public Class LeadShapeClass : Inherits Shape : End Class
    Public Class BalloonShapeClass : Inherits Shape : End Class
    Public Class LinearDimensionShapeClass : Inherits Shape : End Class
    Public Class ParallelDimensionShapeClass : Inherits Shape : End Class
    Public Class RadiusDimensionShapeClass : Inherits Shape : End Class
    Public Class DiameterDimensionShapeClass : Inherits Shape : End Class
    Public Class AngularDimensionShapeClass : Inherits Shape : End Class
    Public Class ArcDimensionShapeClass : Inherits Shape : End Class
    Public Class ToleranceShapeClass : Inherits Shape : End Class
    Public Class HatchShapeClass : Inherits Shape : End Class
    Public Class ImageShapeClass : Inherits Shape : End Class
    Public Class OleObjectShapeClass : Inherits Shape : End Class
    Public Class DrawGroupShapeClass : Inherits Shape : End Class
    Public Class DrawComponentShapeClass : Inherits Shape : End Class

End Namespace
