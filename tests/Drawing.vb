Imports Teigha.DatabaseServices

''' <summary>
''' Helpers of the tests: drawings written by hand in the stand-in's XML format, functions run on them
''' as the example runs them, and the saved drawing read back.
''' </summary>
Public Module Drawing

    ''' <summary>What the last Run wrote to the command line.</summary>
    Public Property Output As String = ""

    ''' <summary>A new empty folder for one test.</summary>
    Public Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "cboxtests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Writes a drawing whose content is body, in a new folder unless the path has one.</summary>
    Public Function Write(fileName As String, body As String) As String
        Dim file As String = If(Path.IsPathRooted(fileName), fileName, Path.Combine(NewFolder(), fileName))
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, "<drawing>" & body & "</drawing>")
        Return file
    End Function

    ''' <summary>Runs the function on the drawing as the example does, keeping the command line in Output.</summary>
    Public Function Run(file As String, functionClass As String, ParamArray properties As String()) As Boolean
        Dim console As New StringWriter(), before As TextWriter = System.Console.Out
        System.Console.SetOut(console)
        Try
            Return CBoxExample.Program.RunFunction(file, functionClass, properties)
        Finally
            System.Console.SetOut(before)
            Output = console.ToString()
        End Try
    End Function

    ''' <summary>Reads a saved drawing.</summary>
    Public Function Read(file As String) As Database
        Dim db As New Database(False, True)
        db.ReadDwgFile(file, FileShare.Read, False, "")
        Return db
    End Function

    ''' <summary>The entities of a block definition, model space by default.</summary>
    Public Function Entities(db As Database, Optional blockName As String = BlockTableRecord.ModelSpace) As List(Of Entity)
        Using ta As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = ta.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim btr As BlockTableRecord = ta.GetObject(bt(blockName), OpenMode.ForRead)
            Dim result As List(Of Entity) = btr.Select(Function(id) DirectCast(ta.GetObject(id, OpenMode.ForRead), Entity)).ToList()
            ta.Commit()
            Return result
        End Using
    End Function

    ''' <summary>The attribute texts of a block reference by tag.</summary>
    Public Function Atts(br As BlockReference) As Dictionary(Of String, AttributeReference)
        Using ta As Transaction = br.Database.TransactionManager.StartTransaction()
            Dim result As Dictionary(Of String, AttributeReference) = br.AttributeCollection.Cast(Of ObjectId).
                Select(Function(id) DirectCast(ta.GetObject(id, OpenMode.ForRead), AttributeReference)).ToDictionary(Function(a) a.Tag)
            ta.Commit()
            Return result
        End Using
    End Function

    ''' <summary>The symbol table's record of that name, or Nothing.</summary>
    Public Function Record(Of T As SymbolTableRecord)(db As Database, tableId As ObjectId, name As String) As T
        Using ta As Transaction = db.TransactionManager.StartTransaction()
            Dim table As SymbolTable = ta.GetObject(tableId, OpenMode.ForRead)
            Dim result As T = If(table.Has(name), DirectCast(ta.GetObject(table(name), OpenMode.ForRead), T), Nothing)
            ta.Commit()
            Return result
        End Using
    End Function

End Module
