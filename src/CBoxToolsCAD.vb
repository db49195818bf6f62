Namespace Global

    ''' <summary>
    ''' CAD helpers and constants shared by all functions of the add-in.
    ''' </summary>
    Public Module CBoxToolsCAD

        ''' <summary>
        ''' Returns the ObjectId of the layer, creating it with the default properties when the drawing
        ''' lacks it.
        ''' </summary>
        ''' <param name="SetCurrent">Optional; no caller's value explains it, so it does nothing.</param>
        Public Function createLayer(ByVal ta As Teigha.DatabaseServices.Transaction, ByVal db As Teigha.DatabaseServices.Database, ByVal LayerName As String, Optional ByVal SetCurrent As Boolean = False) As Teigha.DatabaseServices.ObjectId
            Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(ta, db, LayerName)
        End Function

        ''' <summary>
        ''' Group names of the functions; each array holds the German name at index 0 and the English
        ''' one at index 1 (CBoxBase.LanguageCodeAsInt).
        ''' </summary>
        Public Class CBoxConstants
            Public Shared ReadOnly CBoxGroupName_ISHWELDEZA As String() = {"Weldeza", "Weldeza"}
            Public Shared ReadOnly CBoxGroupName_USERSPEC As String() = {"Kundenspezifisch", "Customer specific"}
            Public Shared ReadOnly CBoxGroupName_BLOCKATT As String() = {"Blöcke und Attribute", "Blocks and attributes"}
            Public Shared ReadOnly CBoxGroupName_CAFMDIV As String() = {"CAFM Diverses", "CAFM miscellaneous"}
            Public Shared ReadOnly CBoxGroupName_CADDIV As String() = {"CAD Diverses", "CAD miscellaneous"}
        End Class

    End Module

End Namespace
