Imports System.ComponentModel
Imports System.Reflection
Imports TORTERIO.CBox

''' <summary>
''' Does the add-in host's part for the functions of TORTERIOCBox.dll, on the CAD system's stand-in:
'''   list                                               group, display name and description of each function
'''   run drawing.dwg FunctionClass [Property=Value ...]  runs one function on the drawing and saves it in place
''' </summary>
Public Module Program

    ''' <summary>The built DLL that holds the functions.</summary>
    Public ReadOnly Property FunctionAssembly As Assembly = GetType(CBoxBase).Assembly

    Public Function Main(args As String()) As Integer
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        If args.Length = 1 AndAlso args(0) = "list" Then
            ListFunctions().ForEach(AddressOf Console.WriteLine)
            Return 0
        ElseIf args.Length >= 3 AndAlso args(0) = "run" Then
            Dim ok As Boolean = RunFunction(args(1), args(2), args.Skip(3).ToArray())
            Console.WriteLine(args(2) & " returned " & ok.ToString)
            Return If(ok, 0, 1)
        End If
        Console.WriteLine("usage: CBoxExample.exe list | run <drawing.dwg> <FunctionClass> [Property=Value ...]")
        Return 2
    End Function

    ''' <summary>One line per function: group (in the user's UI language) | display name | description, its line breaks turned into spaces.</summary>
    Public Function ListFunctions() As List(Of String)
        Return FunctionAssembly.GetTypes().Where(Function(t) t.IsSubclassOf(GetType(CBoxBase)) AndAlso Not t.IsAbstract).
            Select(Function(t) DirectCast(Activator.CreateInstance(t), CBoxBase)).
            Select(Function(f) f.AcScriptItemGroupName & " | " & f.AcScriptItemName_DISPLAY & " | " & String.Join(" ", f.AcScriptItemDescription.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()))).
            OrderBy(Function(s) s).ToList()
    End Function

    ''' <summary>
    ''' Opens the drawing as the active document, creates the function, sets each property through
    ''' its type converter as a property grid does, calls initAssembly with the DLL's path, then
    ''' executeFunction, and saves the drawing in place. Returns what executeFunction returned.
    ''' </summary>
    Public Function RunFunction(drawing As String, functionClass As String, properties As String()) As Boolean
        Dim doc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.Open(IO.Path.GetFullPath(drawing))
        Dim fn As CBoxBase = DirectCast(Activator.CreateInstance(FunctionAssembly.GetTypes().Single(Function(t) t.Name = functionClass)), CBoxBase)
        For Each setting As String In properties
            Dim nameValue As String() = setting.Split({"="c}, 2)
            Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(fn).Find(nameValue(0), True)
            prop.SetValue(fn, prop.Converter.ConvertFromString(nameValue(1)))
        Next
        fn.initAssembly(FunctionAssembly.Location)
        Dim ok As Boolean = fn.executeFunction(doc)
        doc.Database.SaveAs(doc.Name, Teigha.DatabaseServices.DwgVersion.Current)
        Return ok
    End Function

End Module
