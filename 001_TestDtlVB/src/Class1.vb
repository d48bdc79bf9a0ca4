' Builds a parametric rectangle as AutoCAD block definitions for an AEC recipe and places it with
' a jig. DrawRectangle reads the size from the database, the jig mode and hatch flag from the
' palette, and the label position and height factor from recipe data. MakeRectangle fills one
' block definition builder with an outline, an optional hatch and a size label. For the bookends
' mode, MakeRectangleBookends fills two more builders with half-width end pieces, and the jig gets
' all three block references. Class1 only shows a greeting.
Imports System

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports Autodesk.Aec.Recipe
Imports Autodesk.Aec.Recipe.Utilities

Public Class Class1
    Public Sub Test1(ByVal acadApp)
        MsgBox("Greetings from the VB Test!")
    End Sub
End Class

Public Module Module1

    Public Sub DrawRectangle(ByVal acadObj)
        Dim rcpInfo As New RecipeInformationAccess
        Dim xSize As Double = Utilities.Database.GetFieldValueDoubleUnitDependent("SIZE_X")
        Dim ySize As Double = Utilities.Database.GetFieldValueDoubleUnitDependent("SIZE_Y")

        Dim stringJig As String = Palette.GetPropertyValueString("jig")
        Dim boolHatch As Boolean = Palette.GetPropertyValueBool("hatch")
        Dim strPosition As String = Recipe.GetDataValueString("label", "Position")
        Dim dbHeightFactor As Double = Recipe.GetDataValueDouble("label", "HeightFactor")

        ' The builder is started before drawing. On an exception it is aborted and the exception
        ' is rethrown. Finally closes it on both paths, so the jig code below runs only after the
        ' definition has been ended.
        Dim compBuilder As New ComponentBuilderBlockDefinition(rcpInfo)
        compBuilder.Start()
        Try
            MakeRectangle(rcpInfo, compBuilder, xSize, ySize, boolHatch, dbHeightFactor, strPosition)
        Catch ex As Exception
            compBuilder.Abort()
            Throw
        Finally
            compBuilder.EndOrAbort()
        End Try

        ' These are exact, case-sensitive string matches. Any other jig value, including an empty
        ' one, places nothing and leaves Recipe.ReturnStatus unset here.
        If stringJig = "jigStamp" Then
            Recipe.ReturnStatus = JigUtilities.StampIt(compBuilder)
        ElseIf stringJig = "jigArray" Then
            Recipe.ReturnStatus = JigUtilities.LinearArrayIt(compBuilder)
        ElseIf stringJig = "jigBookends" Then
            ' The end pieces get their own builders using the same size and hatch flag, but they
            ' carry no size label.
            Dim compBuilderStart As New ComponentBuilderBlockDefinition(rcpInfo)
            compBuilderStart.Start()
            Dim compBuilderEnd As New ComponentBuilderBlockDefinition(rcpInfo)
            compBuilderEnd.Start()
            Try
                MakeRectangleBookends(rcpInfo, compBuilderStart, compBuilderEnd, xSize, ySize, boolHatch)
            Catch ex As Exception
                compBuilderStart.Abort()
                compBuilderEnd.Abort()
                Throw
            Finally
                compBuilderStart.EndOrAbort()
                compBuilderEnd.EndOrAbort()
            End Try
            ' References are taken only after every builder has passed EndOrAbort. The rectangle
            ' from the first builder serves as the typical piece.
            Dim brefTypical As BlockReference = compBuilder.GetNewReference()
            Dim brefStart As BlockReference = compBuilderStart.GetNewReference()
            Dim brefEnd As BlockReference = compBuilderEnd.GetNewReference()
            Dim currComp As New ComponentBuilderCurrentSpace(rcpInfo)
            Recipe.ReturnStatus = JigUtilities.Bookends(currComp, brefStart, brefEnd, brefTypical, False)
        End If
    End Sub


    ''' <summary>
    ''' The outline runs counter-clockwise from the corner (0,0) to (x,y) and is closed. The hatch
    ''' is attached to the previous boundary, so it must be added right after the polyline.
    ''' </summary>
    Public Sub MakeRectangle(ByVal rcpInfo As RecipeInformationAccess, ByRef compBuilder As ComponentBuilderBlockDefinition, ByVal x As Double, ByVal y As Double, ByVal bHatch As Boolean, ByVal dHeightFactor As Double, ByVal strPosition As String)
        Dim pl2dcollection As New Point2dCollection
        With pl2dcollection
            .Add(New Point2d(0.0, 0.0))
            .Add(New Point2d(x, 0.0))
            .Add(New Point2d(x, y))
            .Add(New Point2d(0.0, y))
        End With
        Dim pl As New Polyline
        compBuilder.SetToDefaultProperties(pl)
        compBuilder.AddPolyline(pl, pl2dcollection, True)
        If bHatch Then
            Dim hatch As New Hatch
            hatch.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31")
            compBuilder.AddHatchToPreviousBoundary(hatch, True)
        End If

        ' Create a string that contains the length and width
        Dim parray(2) As Double
        ' The label is always centred horizontally at x/2, with Z fixed at 0.
        parray(0) = x / 2
        parray(2) = 0
        Dim attachpnt As AttachmentPoint
        ' Example with y=10 and factor 0.1: "Top" puts the anchor at y=10, bottom-centred, so the
        ' text sits on the top edge. "Bottom" puts it at -10*0.1/5 = -0.2, top-centred, just below
        ' the rectangle. Any other value centres it at y=5. The text height is 10*0.1 = 1.
        If strPosition = "Top" Then
            parray(1) = y
            attachpnt = AttachmentPoint.BottomCenter
        ElseIf strPosition = "Bottom" Then
            parray(1) = -y * dHeightFactor / 5
            attachpnt = AttachmentPoint.TopCenter
        Else
            parray(1) = y / 2
            attachpnt = AttachmentPoint.MiddleCenter
        End If
        ' For x=20 and y=10 this gives "20x10".
        Dim sSize As String = CStr(x) & "x" & CStr(y)
        Dim mt As New MText
        mt.Contents = sSize
        mt.Location = New Point3d(parray)
        mt.TextHeight = y * dHeightFactor
        mt.Attachment = attachpnt
        compBuilder.AddToDatabase(mt)

    End Sub

    ''' <summary>
    ''' Example with x=8 and y=4. The start outline is (4,0),(8,0),(8,4),(4,4),(2,2),(6,2),(4,0),
    ''' which is the right half with a zigzag through the middle. The end outline mirrors this on
    ''' the left half, from x=0 to x=4.
    ''' </summary>
    Public Sub MakeRectangleBookends(ByVal rcpInfo As RecipeInformationAccess, ByRef compBuilderStart As ComponentBuilderBlockDefinition, ByRef compBuilderEnd As ComponentBuilderBlockDefinition, ByVal x As Double, ByVal y As Double, ByVal bHatch As Boolean)

        Dim pl2dcollection As New Point2dCollection
        With pl2dcollection
            .Add(New Point2d(x / 2, 0.0))
            .Add(New Point2d(x, 0.0))
            .Add(New Point2d(x, y))
            .Add(New Point2d(x / 2, y))
            .Add(New Point2d(x / 4, y / 2))
            .Add(New Point2d(3 * x / 4, y / 2))
            .Add(New Point2d(x / 2, 0.0))
        End With
        Dim pl2dcollection2 As New Point2dCollection
        With pl2dcollection2
            .Add(New Point2d(x / 2, 0.0))
            .Add(New Point2d(0.0, 0.0))
            .Add(New Point2d(0.0, y))
            .Add(New Point2d(x / 2, y))
            .Add(New Point2d(x / 4, y / 2))
            .Add(New Point2d(3 * x / 4, y / 2))
            .Add(New Point2d(x / 2, 0.0))
        End With

        ' Two parallel diagonal segments. a2d runs from (x/4,-y/2) to (3x/4,y/2), and b2d runs y
        ' higher, so together they reach y/2 below and y/2 above the rectangle.
        Dim a2d As New Point2dCollection
        a2d.Add(New Point2d(x / 4, -y / 2))
        a2d.Add(New Point2d(3 * x / 4, y / 2))

        Dim b2d As New Point2dCollection
        b2d.Add(New Point2d(x / 4, y / 2))
        b2d.Add(New Point2d(3 * x / 4, 3 * y / 2))

        Dim pl As New Polyline
        compBuilderStart.SetToDefaultProperties(pl)
        compBuilderStart.AddPolyline(pl, a2d, True)

        Dim pl2 As New Polyline
        compBuilderStart.SetToDefaultProperties(pl2)
        compBuilderStart.AddPolyline(pl2, b2d, True)

        Dim pl3 As New Polyline
        compBuilderStart.SetToDefaultProperties(pl3)
        compBuilderStart.AddPolyline(pl3, pl2dcollection, True)


        ' The hatch binds to pl3 only because pl3 is the last polyline added. Reordering the adds
        ' would hatch a diagonal instead.
        If bHatch Then
            Dim hatch As New Hatch
            hatch.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31")
            compBuilderStart.AddHatchToPreviousBoundary(hatch, True)
        End If

        ' The end builder repeats both diagonals with new Polyline objects, then adds the
        ' left-half outline last, so its hatch lands on that outline.
        Dim pl4 As New Polyline
        compBuilderEnd.SetToDefaultProperties(pl4)
        compBuilderEnd.AddPolyline(pl4, a2d, True)

        Dim pl5 As New Polyline
        compBuilderEnd.SetToDefaultProperties(pl5)
        compBuilderEnd.AddPolyline(pl5, b2d, True)

        Dim pl6 As New Polyline
        compBuilderEnd.SetToDefaultProperties(pl6)
        compBuilderEnd.AddPolyline(pl6, pl2dcollection2, True)

        If bHatch Then
            Dim hatch2 As New Hatch
            hatch2.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31")
            compBuilderEnd.AddHatchToPreviousBoundary(hatch2, True)
        End If
    End Sub

End Module
