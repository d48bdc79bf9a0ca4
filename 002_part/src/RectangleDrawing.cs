/*
 * Builds a rectangle block from recipe size fields, optionally hatched and labelled with its
 * dimensions, then places it with the jig named by the palette's "jig" property. DrawRectangle
 * reads every input first, fills a ComponentBuilderBlockDefinition through MakeRectangle between
 * Start and EndOrAbort, and only afterwards runs a jig. For "jigBookends" it also builds start and
 * end pieces through MakeRectangleBookends and passes all three block references to
 * JigUtilities.Bookends. The jig's result is written to Recipe.ReturnStatus.
 */
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

using Autodesk.Aec.Recipe;
using Autodesk.Aec.Recipe.Utilities;


public class RectangleDrawing
{
	public static void Test1(object acadApp)
	{
    	System.Windows.Forms.MessageBox.Show("Greetings from the C# Test!");
	}
	public static void DrawRectangle(object acadObj)
	{
		RecipeInformationAccess rcpInfo = new RecipeInformationAccess();
		// Both sizes come back as unit-dependent doubles and drive every coordinate and the text
		// height below.
		double x = Autodesk.Aec.Recipe.Utilities.Database.GetFieldValueDoubleUnitDependent("SIZE_X");
		double y = Autodesk.Aec.Recipe.Utilities.Database.GetFieldValueDoubleUnitDependent("SIZE_Y");
		string jigType  = Palette.GetPropertyValueString("jig");
		bool bHatch = Palette.GetPropertyValueBool("hatch");
		string strPosition = Recipe.GetDataValueString("label", "Position");
		double dHeightFactor = Recipe.GetDataValueDouble("label", "HeightFactor");
	
		// Start is called before the try so that both the catch and the finally act on a builder
		// that has already begun.
		ComponentBuilderBlockDefinition compBuilder = new ComponentBuilderBlockDefinition(rcpInfo);
		compBuilder.Start();
		try
		{
			MakeRectangle(rcpInfo, compBuilder, x, y, bHatch, dHeightFactor, strPosition);
		}
		catch
		{
			// On failure Abort runs first, then the finally still calls EndOrAbort before the
			// exception is rethrown.
			compBuilder.Abort();
			throw;
		}
		finally
		{
			compBuilder.EndOrAbort();

		}
		
		// The jig names are matched exactly and case-sensitively. Any other value, including null,
		// leaves the block built, runs no jig and does not set ReturnStatus here.
		if(jigType == "jigStamp")
		{
			Recipe.ReturnStatus =JigUtilities.StampIt(compBuilder);
		}
		
		else if(jigType == "jigArray")
		{
			Recipe.ReturnStatus = JigUtilities.LinearArrayIt(compBuilder);
		}
		else if(jigType == "jigBookends")
		{
			// Both bookend builders are started before the shared try so that one catch can abort
			// both.
			ComponentBuilderBlockDefinition compBuilderStart = new ComponentBuilderBlockDefinition(rcpInfo);
			compBuilderStart.Start();
			ComponentBuilderBlockDefinition compBuilderEnd = new ComponentBuilderBlockDefinition(rcpInfo);
			compBuilderEnd.Start();
			try
			{
				MakeRectangleBookends(rcpInfo, compBuilderStart, compBuilderEnd, x, y, bHatch);
			}
			catch
			{
				compBuilderStart.Abort();
				compBuilderEnd.Abort();
				throw;
			}
			finally
			{
				compBuilderStart.EndOrAbort();
				compBuilderEnd.EndOrAbort();
			}
			// The plain rectangle block is passed to the jig as the centering piece, between the
			// two bookends.
			BlockReference centering = compBuilder.GetNewReference();
			BlockReference bookStart = compBuilderStart.GetNewReference();
			BlockReference bookEnd = compBuilderEnd.GetNewReference();

			ComponentBuilderCurrentSpace cSpace = new ComponentBuilderCurrentSpace(rcpInfo);


			Recipe.ReturnStatus = JigUtilities.Bookends
                                      (cSpace
                                      ,bookStart
									  ,bookEnd 
										, centering
										, false
									  );


		}

	}

	/// <summary>
	/// Draws a closed polyline from (0,0) to (x,y) and optionally hatches it. It then adds an MText
	/// label such as "10x4" whose height is y times dHeightFactor.
	/// </summary>
	public static void MakeRectangle(RecipeInformationAccess rcpInfo, ComponentBuilder compBuilder
		, double x, double y,  bool bHatch, double dHeightFactor, string strPosition)
	{
		Point2dCollection points = new Point2dCollection();
		points.Add(new Point2d(0.0, 0.0));
		points.Add(new Point2d(x, 0.0));
		points.Add(new Point2d(x, y));
		points.Add(new Point2d(0.0,y));
		Polyline poly = new Polyline();
		compBuilder.SetToDefaultProperties(poly);
		compBuilder.AddPolyline(poly, points, true);
		if(bHatch)
		{
			Hatch hatch = new Hatch();
			hatch.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31");
			// The hatch is added right after the polyline, so that polyline is the previous
			// boundary it fills.
			compBuilder.AddHatchToPreviousBoundary(hatch, true); 
		}

		// The label is always centred horizontally at x/2. Only the vertical position and the
		// anchor depend on strPosition.
		double[] loc = new double[3];
		loc[0] = x/2.0;
		loc[2] = 0.0;
		AttachmentPoint TextAttachmentPoint ;

		if (strPosition == "Top")
		{
			loc[1]= y;
			TextAttachmentPoint = AttachmentPoint.BottomCenter;
		}
		else if (strPosition == "Bottom")
		{
			// For example, with y=4 and dHeightFactor=0.25 the Bottom label sits at -0.2, hanging
			// below the rectangle from its top edge. Top anchors at y=4 and any other value at
			// y=2.
			loc[1]= -y * dHeightFactor/5;
			TextAttachmentPoint = AttachmentPoint.TopCenter;
		}
		else
		{
			loc[1]= y/2;
			TextAttachmentPoint = AttachmentPoint.MiddleCenter;
		}


		

		// Default ToString formatting is used, so x=10 and y=4 produce "10x4".
		string text = x.ToString() + "x" + y.ToString();
		MText mText = new MText();
		mText.Contents = text;
		mText.Location = new Point3d(loc);
		mText.TextHeight = (y * dHeightFactor);
		mText.Attachment = TextAttachmentPoint;
		compBuilder.AddToDatabase(mText);
	}


	/// <summary>
	/// Builds the start piece from the right half of the rectangle and the end piece from the left
	/// half. Each half's inner edge is a notch path through (x/4,y/2) and (3x/4,y/2). For x=8 and
	/// y=4 the outline runs (4,0),(8,0),(8,4),(4,4),(2,2),(6,2),(4,0).
	/// </summary>
	public static void MakeRectangleBookends(RecipeInformationAccess rcpInfo
		, ComponentBuilder compBuilderStart, ComponentBuilder compBuilderEnd
		, double x, double y, bool bHatch)
	{
		Point2dCollection pointsOutline = new Point2dCollection();
		pointsOutline.Add(new Point2d(x/2.0, 0.0));
		pointsOutline.Add(new Point2d(x, 0.0));
		pointsOutline.Add(new Point2d(x, y));
		pointsOutline.Add(new Point2d(x/2.0, y));
		pointsOutline.Add(new Point2d(x/4.0, y/2.0));
		pointsOutline.Add(new Point2d(3*x/4.0, y/2.0));
		pointsOutline.Add(new Point2d(x/2.0, 0.0));

		Point2dCollection pointsShapeBack = new Point2dCollection();
		pointsShapeBack.Add(new Point2d(x/2.0, 0.0));
		pointsShapeBack.Add(new Point2d(0.0, 0.0));
		pointsShapeBack.Add(new Point2d(0.0,y));
		pointsShapeBack.Add(new Point2d(x/2.0, y));
		pointsShapeBack.Add(new Point2d(x/4.0, y/2.0));
		pointsShapeBack.Add(new Point2d(3*x/4.0, y/2.0));
		pointsShapeBack.Add(new Point2d(x/2.0, 0.0));

		Point2dCollection pointsCutterHorizFront = new Point2dCollection();
		// Each cutter is a two-point polyline drawn closed. This one runs from (x/4,-y/2) to
		// (3x/4,y/2), and the next runs from (x/4,y/2) to (3x/4,3y/2).
		pointsCutterHorizFront.Add(new Point2d(x/4.0, -y/2.0));
		pointsCutterHorizFront.Add(new Point2d(3*x/4.0, y/2.0));

		Point2dCollection pointsCutterVerticalFront = new Point2dCollection();
		pointsCutterVerticalFront.Add(new Point2d(x/4.0, y/2.0));
		pointsCutterVerticalFront.Add(new Point2d(3*x/4.0, 3*y/2.0));



		Polyline polyHCutFront = new Polyline();
		compBuilderStart.SetToDefaultProperties(polyHCutFront);
		compBuilderStart.AddPolyline(polyHCutFront, pointsCutterHorizFront, true);
		Polyline polyVCutFront = new Polyline();
		compBuilderStart.SetToDefaultProperties(polyVCutFront);
		compBuilderStart.AddPolyline(polyVCutFront, pointsCutterVerticalFront, true);




		// The outline is added after the cutters, so the following hatch uses the outline as its
		// boundary.
		Polyline polyFront = new Polyline();
		compBuilderStart.SetToDefaultProperties(polyFront);
		compBuilderStart.AddPolyline(polyFront, pointsOutline, true);
		if(bHatch)
		{
			Hatch hatchFront = new Hatch();
			hatchFront.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31");
			compBuilderStart.AddHatchToPreviousBoundary(hatchFront, true); 
		}

		// The end builder reuses the same cutter point collections as the start builder, so both
		// pieces get identical cutters.
		Polyline polyHCutBack = new Polyline();
		compBuilderEnd.SetToDefaultProperties(polyHCutBack);
		compBuilderEnd.AddPolyline(polyHCutBack, pointsCutterHorizFront, true);

		Polyline polyVCutBack = new Polyline();
		compBuilderEnd.SetToDefaultProperties(polyVCutBack);
		compBuilderEnd.AddPolyline(polyVCutBack, pointsCutterVerticalFront, true);

		Polyline polyBack = new Polyline();
		compBuilderEnd.SetToDefaultProperties(polyBack);
		compBuilderEnd.AddPolyline(polyBack, pointsShapeBack, true);
		if(bHatch)
		{
			Hatch hatchBack = new Hatch();
			hatchBack.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31");
			compBuilderEnd.AddHatchToPreviousBoundary(hatchBack, true); 
		}
	}



}
