Imports System.IO
Imports ArcViewShapeFileDLL

''' <summary>
''' Creates a small polygon shapefile with a text and a numeric field in the folder it is given,
''' reads it back and finds a record by a query and by a coordinate.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim Folder = If(args.Length > 0, args(0), ".")
        Directory.CreateDirectory(Folder)
        Dim FileName = Path.Combine(Folder, "parcels.shp")

        ' Create the file, define its fields and append two shapes with their values.
        Dim Shapes As New ShapeFiles
        Shapes.OpenShape(FileName, ShapeFiles.eNew.shpCreate, ShapeFiles.eShapeType.shpPolygon)
        Shapes.ShapeFields.Add("NAME", ShapeFiles.eFieldType.shpText, 16, 0)
        Shapes.ShapeFields.Add("VALUE", ShapeFiles.eFieldType.shpNumeric, 10, 2)
        Shapes.AppendFieldDefs()

        ' A 10 x 10 square, clockwise, with a 5 x 5 hole, anticlockwise, as part 2.
        For Each Corner In {(0, 0), (0, 10), (10, 10), (10, 0), (0, 0)}
            Shapes.Vertices.AddVertice(Corner.Item1, Corner.Item2, 1)
        Next
        For Each Corner In {(2, 2), (7, 2), (7, 7), (2, 7), (2, 2)}
            Shapes.Vertices.AddVertice(Corner.Item1, Corner.Item2, 2)
        Next
        Shapes.ShapeFields("NAME").Value = "Courtyard"
        Shapes.ShapeFields("VALUE").Value = 1250.5
        Shapes.CreateShape()

        ' A triangle.
        For Each Corner In {(20, 0), (20, 6), (28, 0), (20, 0)}
            Shapes.Vertices.AddVertice(Corner.Item1, Corner.Item2, 1)
        Next
        Shapes.ShapeFields("NAME").Value = "Meadow"
        Shapes.ShapeFields("VALUE").Value = 300
        Shapes.CreateShape()

        ' Open the file again and walk its records.
        Shapes.OpenShape(FileName)
        Console.WriteLine($"{FileName}: {Shapes.ShapeType}, {Shapes.ShapeCount} records")
        Shapes.MoveFirst()
        Do Until Shapes.EOF
            Console.WriteLine($"Record {Shapes.CurrentRecord}: NAME={Shapes.ShapeFields("NAME").Value} VALUE={Shapes.ShapeFields("VALUE").Value} " &
                              $"area={Shapes.ShapeArea} centroid=({Shapes.CentroidX:0.###}, {Shapes.CentroidY:0.###}) perimeter={Shapes.Perimeter}")
            Shapes.MoveNext()
        Loop

        Shapes.FindFirst("VALUE < 1000 AND NAME = 'Meadow'")
        Console.WriteLine($"FindFirst(""VALUE < 1000 AND NAME = 'Meadow'""): record {Shapes.CurrentRecord}, NoMatch={Shapes.NoMatch}")
        Shapes.FindbyCoord(1, 1)
        Console.WriteLine($"FindbyCoord(1, 1): record {Shapes.CurrentRecord} ({Shapes.ShapeFields("NAME").Value})")
    End Sub
End Module
