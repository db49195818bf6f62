''' <summary>
''' Writes cylinder numbers into door blocks. For each door it picks the nearest cylinder marker,
''' either a block reference or a text, that lies closer than 2 drawing units, and copies that
''' marker's number into the door's "SCHLIESSANL_NR" attribute. Doors, cylinder blocks and cylinder
''' texts are first gathered by three selection helper calls and opened for write in one
''' transaction. Each match is drawn as a line from the door to the marker, and the marker is moved
''' onto a layer created at the start. Nothing is saved until the single commit at the end, after
''' the number of matched doors is written to the command line.
''' </summary>
<Serializable()> Public Class AcScriptObjects_DRALAZO_TuerZyl : Inherits CBoxBase

    Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "DRALAZO-Zylindernummer"
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            Return AcScriptItemGroupName & ": " & vbNewLine & "Schreibt die Zylindernummern in Türen"
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPEC(LanguageCodeAsInt)
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim ret As Boolean = False
        Try
            '*relaod** Need element for specific scenarios
            ret = True
        Catch ex As Exception

        End Try
        Return ret
    End Function
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim ret As Boolean = False
        Dim Ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim Docl As Bricscad.ApplicationServices.DocumentLock = Nothing
        Try
            ' Get document lock
            Docl = AcadDoc.LockDocument

            ' Initiate the Transaction
            Ta = AcadDoc.Database.TransactionManager.StartTransaction
            'Read the current space
            Dim BTRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(Ta, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)

            'Create the layer
            Dim lay_id As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(Ta, AcadDoc.Database, "AROTEINF-B-------5--_ZYL_Found",
                                                                                                       3, -1, 0,
                                                                                                       "", True, True, 0)


            ' The loop below casts each door to BlockReference, so every object this selection
            ' returns must be a block reference; otherwise the cast throws and nothing is
            ' committed.
            Dim DoorSelSet As Bricscad.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "AR_OT_TEXT*", "AROTEINF-B-------5--", False, False, "")
            Dim DoorObjects As Teigha.DatabaseServices.DBObjectCollection = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(DoorSelSet, Ta, Teigha.DatabaseServices.OpenMode.ForWrite)

            ' Cylinder blocks and cylinder texts are collected separately because the two loops
            ' below cast them to BlockReference and DBText respectively.
            Dim ZylSelSet As Bricscad.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "*", "AROTEINF-B-------5--_ZYL*", False, False, "")
            Dim ZylObjects As Teigha.DatabaseServices.DBObjectCollection = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ZylSelSet, Ta, Teigha.DatabaseServices.OpenMode.ForWrite)

            Dim ZylSelSetTxt As Bricscad.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "TEXT", "AROTEINF-B-------5--_ZYL*", False, False, "")
            Dim ZylObjectsTxt As Teigha.DatabaseServices.DBObjectCollection = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ZylSelSetTxt, Ta, Teigha.DatabaseServices.OpenMode.ForWrite)

            '-2014.11.19 Let's find all doors and assign the closest ZYL block
            Dim AssignedZyl As New Teigha.DatabaseServices.DBObjectCollection
            ' lastDist and Candidates are reset for each door, so doors are matched independently.
            ' A marker is not removed once it is assigned, so two doors near the same marker both
            ' receive its number.
            For Each Door As Teigha.DatabaseServices.BlockReference In DoorObjects
                Dim Candidates As New Teigha.DatabaseServices.DBObjectCollection
                Dim lastDist As Double = Double.MaxValue
                If ZylObjects IsNot Nothing AndAlso ZylObjects.Count > 0 Then
                    For Each Zyl As Teigha.DatabaseServices.BlockReference In ZylObjects
                        Dim currDist As Double = mmath.GetDist2d(Door.Position, Zyl.Position)
                        If currDist < 2 Then
                            ' Only item 0 of Candidates is kept as the nearest: a new best goes to
                            ' the front and all others are appended unsorted. Distances 1.5, 0.8,
                            ' 1.2 give the order 0.8, 1.5, 1.2. On a tie the candidate found first
                            ' stays in front.
                            If currDist < lastDist Then
                                If (Candidates.Count = 0) Then
                                    Candidates.Add(Zyl)
                                Else
                                    Candidates.Insert(0, Zyl)
                                End If
                                lastDist = currDist
                            Else
                                Candidates.Add(Zyl)
                            End If
                        End If
                    Next
                End If
                '******** Text
                If ZylObjectsTxt IsNot Nothing AndAlso ZylObjectsTxt.Count > 0 Then
                    ' lastDist still holds the best block distance here, so a text wins only when
                    ' it is strictly nearer. With a block at 1.2 and a text at 0.9, the text is
                    ' picked; with the text at 1.2, the block stays in front.
                    For Each Zyl As Teigha.DatabaseServices.DBText In ZylObjectsTxt
                        Dim currDist As Double = mmath.GetDist2d(Door.Position, Zyl.Position)
                        If currDist < 2 Then
                            If currDist < lastDist Then
                                If (Candidates.Count = 0) Then
                                    Candidates.Add(Zyl)
                                Else
                                    Candidates.Insert(0, Zyl)
                                End If
                                lastDist = currDist
                            Else
                                Candidates.Add(Zyl)
                            End If
                        End If
                    Next
                End If

                '**** Hier sowohl mit Blk als auch Txt testen. Hab ich nur ZylTxt 
                Dim bestZylBlk As Teigha.DatabaseServices.BlockReference = Nothing
                Dim bestZylTxt As Teigha.DatabaseServices.DBText = Nothing
                ' Only item 0 of Candidates decides the match; the rest of the list is never read.
                If Candidates.Count > 0 Then
                    ' The type test sends the winner to the block branch or the text branch. With
                    ' no candidate within 2 units, both stay Nothing and the door is left
                    ' unchanged.
                    If TypeOf (Candidates.Item(0)) Is Teigha.DatabaseServices.BlockReference Then
                        bestZylBlk = Candidates.Item(0)
                    Else
                        bestZylTxt = Candidates.Item(0)
                    End If
                End If
                If bestZylBlk IsNot Nothing Then
                    ' The line from the door's insertion point to the marker shows the assignment.
                    ' It is appended to model space and registered with the transaction so the
                    ' commit saves it.
                    Dim drawLine As New Teigha.DatabaseServices.Line(Door.Position, bestZylBlk.Position)
                    drawLine.LayerId = lay_id
                    BTRec.AppendEntity(drawLine)
                    Ta.AddNewlyCreatedDBObject(drawLine, True)
                    AssignedZyl.Add(bestZylBlk)

                    ' Putting the marker on the layer created above places matched markers
                    ' together with the connecting lines.
                    bestZylBlk.LayerId = lay_id
                    Dim ZylNr As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(Ta, bestZylBlk.AttributeCollection, "ZYLINDERNUMMER")
                    ' The number comes from the ZYLINDERNUMMER attribute. When the helper returns
                    ' an empty string, the block name is used instead, so a reference of block
                    ' "Z-1047" writes "Z-1047".
                    If ZylNr = String.Empty Then ZylNr = bestZylBlk.Name
                    TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(Ta, Door.AttributeCollection, "SCHLIESSANL_NR", ZylNr, False, False)
                ElseIf bestZylTxt IsNot Nothing Then
                    Dim drawLine As New Teigha.DatabaseServices.Line(Door.Position, bestZylTxt.Position)
                    drawLine.LayerId = lay_id
                    BTRec.AppendEntity(drawLine)
                    Ta.AddNewlyCreatedDBObject(drawLine, True)
                    AssignedZyl.Add(bestZylTxt)

                    bestZylTxt.LayerId = lay_id
                    ' For a text marker, the whole TextString is written as the number, with no
                    ' attribute lookup.
                    Dim ZylNr As String = bestZylTxt.TextString
                    TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(Ta, Door.AttributeCollection, "SCHLIESSANL_NR", ZylNr, False, False)
                End If
            Next
            ' AssignedZyl gets one entry per matched door, so 7 matches out of 12 doors prints "7
            ' von 12 zugewiesen". A marker shared by two doors is counted twice.
            If AssignedZyl IsNot Nothing AndAlso AssignedZyl.Count > 0 Then
                AcadDoc.Editor.WriteMessage(AssignedZyl.Count & " von " & DoorObjects.Count & " zugewiesen")
            Else
                AcadDoc.Editor.WriteMessage("Keine Zylinder zugewiesen")
            End If


            ' Lines, layer changes and attribute values are all saved together here. An exception
            ' before this point leaves the drawing untouched, because the Finally disposes the
            ' uncommitted transaction.
            Ta.Commit()
            ret = True
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error occured", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowAll, False, Nothing)
            ret = False
        Finally
            If Ta IsNot Nothing Then
                Ta.Dispose()
                Ta = Nothing
            End If
            If Docl IsNot Nothing Then
                Docl.Dispose()
                Docl = Nothing
            End If
        End Try
        Return ret
    End Function

End Class
