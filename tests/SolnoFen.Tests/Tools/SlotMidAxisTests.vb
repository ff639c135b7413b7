Imports Inventor
Imports SolnoFen.Common
Imports Xunit

Public Class SlotMidAxisTests

    <Fact>
    Public Sub ASelectedSlotFaceGetsAWorkPointAtTheCentroidOfEachArcEdgeNamedAfterItsFeature()
        Dim part As New PartDocument, cdef As New PartComponentDefinition
        part.ComponentDefinition = cdef
        g_inventorApplication = New Application With {.ActiveDocument = part, .ActiveDocumentType = DocumentTypeEnum.kPartDocumentObject}
        Dim slot = cdef.Features.Store(New PartFeature With {.Name = "Slot1"})
        ' An obround: two round faces (5891) and two flat ones (5890), each tangent to the other three.
        Dim faces = {5891, 5890, 5891, 5890}.Select(Function(t) slot.Faces.Store(New Face With {.SurfaceType = t, .CreatedByFeature = slot})).ToArray()
        For Each f In faces
            For Each other In faces.Where(Function(x) x IsNot f)
                f.TangentiallyConnectedFaces.Store(other)
                f.TangentFaces.Store(other)
            Next
        Next
        faces(0).Edges.Store(New Edge With {.GeometryType = 5125})
        faces(0).Edges.Store(New Edge With {.GeometryType = 5125})
        part.SelectSet.Select(faces(0))

        Assert.True(GuiFactory.f_AI_Slot_CreateMidAxis())

        Assert.Equal({"DI_WP_Slot1", "DI_WP_Slot1"}, cdef.WorkPoints.Cast(Of WorkPoint)().Select(Function(w) w.Name))
        Assert.Equal({"DI_WA_Slot1"}, cdef.WorkAxes.Cast(Of WorkAxis)().Select(Function(w) w.Name))
    End Sub

End Class
