' For each master drawing named in the settings, this opens the DWG as a side database and
' resolves its xrefs. For each xref whose file is not found, it looks in the master's own folder
' for files whose names differ only in characters 17–18, and relinks the xref to the
' highest-sorting one when that name sorts above the old one. Before relinking, the xref layers'
' frozen/off states go into one dictionary per drawing. A first transaction commits the relinks
' and bumps the title-block and revision-table entries; a second reloads the changed xrefs and
' reapplies the saved states. The drawing is then saved to a temp AC1032 file and copied over the
' master.
#Region "IMPORTS"
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIOTools = TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports System.Runtime.InteropServices
Imports CBoxToolsCAD.CBoxConstants
Imports CBoxToolsCAD.CBoxTypeConverters
#End Region
<Serializable()>
Public Class AcScriptObjects_USERSPECOMV_XRefUpdateRevisions
	Inherits CBoxBase
	'------------------------------------------------------------------------------------------------------------------------------
#Region "FUNCTION"
	'BASE-SETTINGS
	Public Overrides ReadOnly Property AcScriptItemName As String
		Get
			' German text is chosen when the short language code starts with "DE" in any letter
			' case; every other code gets English. The other bilingual members and messages below
			' use the same test.
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return "XRef-Versionsaktualisierung"
			Else
				Return "XRef-version refresh"
			End If
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemDescription As String
		Get
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return AcScriptItemGroupName & ": " & vbCrLf &
				 "XRef-Versionsaktualisierung"
			Else
				Return AcScriptItemGroupName & ": " & vbCrLf &
				 "XRef-version refresh"
			End If
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemGroupName As String
		Get
			' The group name comes from a lookup indexed by the numeric language code, and the
			' description property prefixes it to the item name.
			Return CBoxGroupName_USERSPECOMV(LanguageCodeAsInt)
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
		Get
			Return True
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
		Get
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return "XRef-Versionsaktualisierung"
			Else
				Return "XRef-version refresh"
			End If
		End Get
	End Property
	Public Overrides Function AcScriptItemDescriptionsLong() As String
		Dim ItemDesc As String = ""

		If LanguageCodeShort.ToUpper.StartsWith("DE") Then
			ItemDesc = "Diese Funktion geht durch Master-DWG und prüft, ob die XRef's alle als Datei existieren"
			ItemDesc &= vbCrLf & "Ist zu einem XRef die Datei nicht mehr vorhanden, wird nach einer Datei mit dem Namen der nächsten Versionsnummer gesucht und getauscht."
		Else
			ItemDesc = "This function creates goes through master dwg-files, looks if there exists XRefs, if yes, if all XRef's exist."
			ItemDesc &= vbCrLf & "If a XRef is missing, it's searching for a file with a filename with a higher version number."
		End If

		Return ItemDesc
	End Function
	Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
		Get
			Return "TORTERIO_*,OMVINT_*"
		End Get
	End Property
	Public Overrides ReadOnly Property DateFunctionIntroduction As String
		Get
			Return "2019-11-27"
		End Get
	End Property
	Public Overrides ReadOnly Property DateFunctionLastUpdate As String
		Get
			Return "2020-03-04"
		End Get
	End Property
	'------------------------------------------------------------------------------------------------------------------------------
	Public Overrides Function initAssembly(ByVal Path As String) As Boolean
		' No setup is done here; the Try body cannot throw, so this returns True for any path.
		Dim RetVal As Boolean = False
		Try
			RetVal = True
		Catch exVB As Exception

		End Try
		Return RetVal
	End Function
	''' <summary>
	''' Returns True only when master files were given and no drawing raised an exception. A failure
	''' in one drawing is reported and the loop goes on with the next file, so earlier masters may
	''' already be rewritten.
	''' </summary>
	Public Overrides Function executeFunction(Optional ByVal AcadDoc As Document = Nothing) As Boolean
		Dim RetVal As Boolean = True
		'-----

		If RetVal Then
			Dim FileNames() As String = Nothing
			' With no master list nothing is opened; the user gets a message and the function
			' returns False.
			If Not pFileNamesMASTER Is Nothing AndAlso pFileNamesMASTER.Length > 0 Then
				' CR is stripped before splitting on LF, so CRLF and LF lists split alike; "a.dwg"
				' CRLF "b.dwg" CRLF gives {"a.dwg", "b.dwg", ""}, and the empty trailing entry is
				' skipped below.
				FileNames = pFileNamesMASTER.Replace(ControlChars.Cr, "").Split(ControlChars.Lf)
			Else
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					TORTERIOTools.MessageAdd2("Keine Dateien als Master-DWG's angegeben.", Nothing, TORTERIOTools.MsgTypes.All, False, Nothing)
				Else
					TORTERIOTools.MessageAdd2("No master-dwg files defined.", Nothing, TORTERIOTools.MsgTypes.All, False, Nothing)
				End If
				RetVal = False
			End If

			If RetVal Then
				For Each ItemX As String In FileNames
					If Not String.IsNullOrEmpty(ItemX) Then
						Dim _AcadDB As Database = Nothing
						Dim _AcadDBTrans As Transaction = Nothing
						Dim XRefsFound As Boolean = False
						Try
							'Check if we 'have to' update stuff in Acad-drawing, so it has to be opened...
							_AcadDB = New Database(False, True)
							' The drawing is opened for read and write without sharing, so no one
							' else can open it while it is processed. Code-page conversion is
							' allowed and the password is empty.
							_AcadDB.ReadDwgFile(ItemX, FileOpenMode.OpenForReadAndWriteNoShare, True, "")
							' CloseInput(True) loads all objects into memory and releases the
							' source file, so the later copy back over the master does not depend
							' on this read.
							_AcadDB.CloseInput(True)
							' This first transaction holds the relinks and the revision bump. If
							' nothing is relinked it is never committed, the Finally block
							' disposes it, and the master file stays as it was.
							_AcadDBTrans = _AcadDB.TransactionManager.StartTransaction
							' The xrefs are resolved first, so a missing file shows up as a graph
							' node with the status FileNotFound.
							_AcadDB.ResolveXrefs(False, False)
							Dim xGraph As XrefGraph = _AcadDB.GetHostDwgXrefGraph(True)
							Dim ObjIdCol As New ObjectIdCollection
							' Shared by every relinked xref of this drawing and keyed by full
							' layer name, it carries the saved layer states from the first
							' transaction to restoreLayerState in the second.
							Dim LayersVisAll As Dictionary(Of String, myLayer) = New Dictionary(Of String, myLayer)
							'Loop over all xrefs in drawing (all nodes are checked, so the whole tree is scanned)
							For iNode As Integer = 0 To xGraph.NumNodes - 1
								Dim xGraphNode As XrefGraphNode = xGraph.GetXrefNode(iNode)
								' Only nodes whose file is not found are relinked. Resolved, unloaded
								' and unreferenced xrefs and the host drawing itself are left alone.
								If xGraphNode.XrefStatus = XrefStatus.FileNotFound Then
									Debug.Print("NOT SOLVED: " & xGraph.GetXrefNode(iNode).Name)
									'XREF is missing, search for newer version
									Dim NAME As String = xGraph.GetXrefNode(iNode).Name
									Dim NewFileName As String = ""
									' Candidates are searched only in the master drawing's folder,
									' not in the folder the missing xref used to point to.
									Dim DirName As String = My.Computer.FileSystem.GetFileInfo(ItemX).DirectoryName
									' Characters 17–18 of the xref name become wildcards, so other
									' revisions match. "ABCDEFGHIJKLMNOP01_PLAN" gives
									' "ABCDEFGHIJKLMNOP??_PLAN.dwg", which matches
									' "ABCDEFGHIJKLMNOP03_PLAN.dwg". A name of 16 characters or
									' fewer gives the name followed by "??.dwg".
									Dim NewFileFilter As String = Left(NAME, 16) & "??" & Mid(NAME, 19) & ".dwg"
									Dim files As ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(DirName, _
																															 Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, NewFileFilter)
									' If a missing xref has no candidate file of a higher revision
									' in the folder, it stays as it is and does not count toward
									' XRefsFound.
									If Not files Is Nothing AndAlso files.Count > 0 AndAlso files.Max(Function(F) IO.Path.GetFileNameWithoutExtension(F).ToUpper) > NAME.ToUpper Then
										' The test above compares the largest candidate name,
										' without extension and in upper case, with the old name
										' as strings. With "…01_PLAN" missing and "…03_PLAN"
										' present, "…03_PLAN" sorts higher and the xref is
										' relinked.
										Dim NewFileName_W_PATH As String = ""
										If files.Count = 1 Then
											NewFileName_W_PATH = files(0)
										Else
											'Search for the newest REV
											For Each FileNameX2 As String In files
												' The search starts from "", so any path beats it.
												' All candidates share one folder, so comparing full
												' paths orders them by file name and keeps the
												' highest revision.
												If FileNameX2 > NewFileName_W_PATH Then NewFileName_W_PATH = FileNameX2
											Next
										End If
										' The new block name is the chosen file's name with its
										' extension text removed, e.g. "ABCDEFGHIJKLMNOP03_PLAN".
										NewFileName = My.Computer.FileSystem.GetFileInfo(NewFileName_W_PATH).Name.Replace(My.Computer.FileSystem.GetFileInfo(NewFileName_W_PATH).Extension, "")
										If Me.pXRefPathType = PathOption.AbsolutePath Then
											'Xref with absolute path
											Dim XRefBlock As BlockTableRecord = TryCast(_AcadDBTrans.GetObject(xGraphNode.BlockTableRecordId, OpenMode.ForWrite), BlockTableRecord)
											' Layer states must be captured before the rename
											' below, because addLayerState builds its filter from
											' the current block name.
											addLayerState(_AcadDB, _AcadDBTrans, XRefBlock.Name, LayersVisAll)
											XRefBlock.PathName = NewFileName_W_PATH
											XRefBlock.Name = NewFileName
											ObjIdCol.Add(XRefBlock.ObjectId)
										ElseIf Me.pXRefPathType = PathOption.RelativePath Then
											'Xref with relative path (to parent)
											Dim UriParent As New Uri(My.Computer.FileSystem.GetFileInfo(ItemX).DirectoryName)
											Dim UriXRef As New Uri(My.Computer.FileSystem.GetFileInfo(NewFileName_W_PATH).DirectoryName)
											' Candidates come only from the master's own folder,
											' so both URIs name the same directory. The relative
											' URI is then empty and becomes ".\" on the next line.
											' UnescapeDataString turns escapes such as %20 back
											' into plain characters.
											Dim PathRelative As String = Uri.UnescapeDataString(UriParent.MakeRelativeUri(UriXRef).ToString())
											If PathRelative = "" Then PathRelative = ".\"
											' NewFileName carries no directory, so GetName returns
											' it as is, and the result looks like
											' ".\ABCDEFGHIJKLMNOP03_PLAN.dwg".
											Dim XRefFileNameRelative As String = PathRelative & My.Computer.FileSystem.GetName(NewFileName) & ".dwg"
											Dim XRefBlock As BlockTableRecord = TryCast(_AcadDBTrans.GetObject(xGraphNode.BlockTableRecordId, OpenMode.ForWrite), BlockTableRecord)
											addLayerState(_AcadDB, _AcadDBTrans, XRefBlock.Name, LayersVisAll)
											XRefBlock.PathName = XRefFileNameRelative
											XRefBlock.Name = NewFileName
											ObjIdCol.Add(XRefBlock.ObjectId)
										End If
										' Set whenever a higher-revision candidate was found,
										' which later triggers the revision bump, reload and save
										' of this drawing.
										XRefsFound = True
									End If
								Else
									Debug.Print("SOLVED: " & xGraph.GetXrefNode(iNode).Name)
								End If
							Next
							' Only drawings with at least one relinked xref are changed and
							' written back; the rest are left untouched on disk.
							If XRefsFound Then
								'Update Transaction
								increaseRevision(_AcadDB, _AcadDBTrans)

								' The relinks and revision bump are committed before the reload,
								' so the reload in the next transaction runs on the new paths and
								' names.
								_AcadDBTrans.Commit()
								_AcadDBTrans.Dispose()
								_AcadDBTrans = Nothing

								'Start new transaction
								_AcadDBTrans = _AcadDB.TransactionManager.StartTransaction

								'Reload XREFs
								_AcadDB.ReloadXrefs(ObjIdCol)
								'Restore original layerstates
								restoreLayerState(_AcadDB, _AcadDBTrans, LayersVisAll)

								' This second commit keeps the layer states that restoreLayerState
								' set after the reload.
								_AcadDBTrans.Commit()
								_AcadDBTrans.Dispose()
								_AcadDBTrans = Nothing

								'(2016 needs "long file_name"-File (even in an 8.3-TEMP-directory?) so save as TEMP-file and copy back)
								' GetTempFileName itself creates the empty file FileName_TEMPBASE, so it
								' is deleted along with the .dwg copy.
								Dim FileName_TEMPBASE As String = My.Computer.FileSystem.GetTempFileName
								Dim FileName_TEMP = FileName_TEMPBASE & ".dwg"
								' The drawing is written to a temp file in AC1032 format first,
								' and the database is disposed before that file is copied over the
								' master.
								_AcadDB.SaveAs(FileName_TEMP, DwgVersion.AC1032)
								_AcadDB.Dispose()
								_AcadDB = Nothing
								' Overwrite is True, so the master DWG is replaced in place by the
								' saved copy.
								My.Computer.FileSystem.CopyFile(FileName_TEMP, ItemX, True)
								My.Computer.FileSystem.DeleteFile(FileName_TEMP)
								My.Computer.FileSystem.DeleteFile(FileName_TEMPBASE)

							End If
						Catch exVB As Exception
							' Any exception in this drawing is reported with its details and makes
							' the overall result False. The Finally block then disposes whatever
							' is still open, so an uncommitted transaction is abandoned.
							If LanguageCodeShort.ToUpper.StartsWith("DE") Then
								TORTERIOTools.MessageAdd2("Unbekannter Fehler aufgetreten.", exVB, TORTERIOTools.MsgTypes.All, False, Nothing)
							Else
								TORTERIOTools.MessageAdd2("Unknown error occured.", exVB, TORTERIOTools.MsgTypes.All, False, Nothing)
							End If
							RetVal = False
						Finally
							'Starting transaction active? End it...
							If Not _AcadDBTrans Is Nothing Then
								_AcadDBTrans.Dispose()
								_AcadDBTrans = Nothing
							End If
							'DB used to open and edit XRefs? close it...
							If Not _AcadDB Is Nothing Then
								_AcadDB.Dispose()
								_AcadDB = Nothing
							End If
						End Try
					End If
				Next
			End If

		End If

		Return RetVal
	End Function
#End Region

	''' <summary>
	''' Records the frozen/off state of every layer that belongs to any revision of the given xref.
	''' For "ABCDEFGHIJKLMNOP01_PLAN" the Like filter is "ABCDEFGHIJKLMNOP??_PLAN|*", matching
	''' layers such as "ABCDEFGHIJKLMNOP01_PLAN|WALLS". Dictionary.Add throws if a layer name is
	''' already present, which ends this drawing through the caller's Catch. The result is always
	''' True.
	''' </summary>
	Private Function addLayerState(ByRef DB As Database, ByRef TrAct As Transaction, ByVal XRefName As String, ByRef LayList As Dictionary(Of String, myLayer)) As Boolean
		Dim RetVal As Boolean = True
		'XRef-Layer as filter
		Dim LayFilter As String = (Mid(XRefName, 1, 16) & "??" & Mid(XRefName, 19)).ToUpper & "|*"
		Debug.Print("Layer state save")
		Dim acLayTbl As LayerTable = TrAct.GetObject(DB.LayerTableId, OpenMode.ForRead)
		For Each ObjId As ObjectId In acLayTbl
			Dim acLayTblRec As LayerTableRecord = TrAct.GetObject(ObjId, OpenMode.ForRead)
			If acLayTblRec.Name.ToUpper Like LayFilter Then
				Dim LayName As String = acLayTblRec.Name
				LayList.Add(LayName, New myLayer(LayFilter, LayName, acLayTblRec.IsFrozen, acLayTblRec.IsOff))
			End If
		Next
		Return RetVal
	End Function
	''' <summary>
	''' Reapplies saved states after the reload. Only layers saved as frozen or off are handled;
	''' layers saved as thawed and on keep whatever the reload gave them. Layer records are opened
	''' for read and upgraded only when a state differs. The result is always True.
	''' </summary>
	Private Function restoreLayerState(ByRef DB As Database, ByRef TrAct As Transaction, ByRef LayList As Dictionary(Of String, myLayer)) As Boolean
		Dim RetVal As Boolean = True
		Dim acLayTbl As LayerTable = TrAct.GetObject(DB.LayerTableId, OpenMode.ForRead)
		If Not LayList Is Nothing AndAlso LayList.Count > 0 Then
			For Each LayInfo As myLayer In LayList.Values
				If LayInfo.pIsFrozen = True OrElse LayInfo.pIsOff = True Then
					For Each ObjId As ObjectId In acLayTbl
						Dim acLayTblRec As LayerTableRecord = TrAct.GetObject(ObjId, OpenMode.ForRead)
						'Source: Will be removed, restore to previous state
						If acLayTblRec.Name.ToUpper Like LayInfo.pLayerFilter Then
							' Filter2 replaces the trailing "|*" with the saved layer's own
							' "|suffix". The filter prefix is as long as the old xref name, so the
							' Mid start lands on the "|". "ABCDEFGHIJKLMNOP??_PLAN|*" plus
							' "ABCDEFGHIJKLMNOP01_PLAN|WALLS" gives
							' "ABCDEFGHIJKLMNOP??_PLAN|WALLS", which matches the same layer under
							' revision 03.
							Dim Filter2 As String = Left(LayInfo.pLayerFilter, LayInfo.pLayerFilter.Length - 2) & Mid(LayInfo.pLayerName, LayInfo.pLayerFilter.Length - 1)
							If acLayTblRec.Name.ToUpper Like Filter2.ToUpper Then
								If acLayTblRec.IsFrozen <> LayInfo.pIsFrozen OrElse acLayTblRec.IsOff <> LayInfo.pIsOff Then
									acLayTblRec.UpgradeOpen()
									acLayTblRec.IsFrozen = LayInfo.pIsFrozen
									acLayTblRec.IsOff = LayInfo.pIsOff
								End If

							End If
						End If
					Next
				End If
			Next
		End If
		Return RetVal
	End Function
	''' <summary>
	''' Raises the revision number in the model-space title block and writes a new row into the
	''' four-row revision table. The table is touched only when a new number was computed, so a
	''' missing title block leaves both unchanged. Problems are reported as messages, not
	''' exceptions.
	''' </summary>
	Private Sub increaseRevision(ByRef AcadDocDB As Database, ByRef TrAct As Transaction)
		Dim NewRevision As String = ""
		Dim ModelSpaceID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(AcadDocDB)
		Dim blkTbl As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead)
		'================================================================
		'Increase revison-number => use main-title-block
		'================================================================
		If blkTbl.Has(Blockname_TitleBlock) Then
			Dim RevBlock As BlockTableRecord = TrAct.GetObject(blkTbl.Item(Blockname_TitleBlock), OpenMode.ForRead)
			Dim BlockRefAll As ObjectIdCollection = RevBlock.GetBlockReferenceIds(True, True)
			If Not BlockRefAll Is Nothing Then
				Dim BlockRefMdlSpace As BlockReference = Nothing
				For Each SS As ObjectId In BlockRefAll
					' A reference owned by model space is taken as the title block, and the first
					' such reference found is used.
					If TryCast(TrAct.GetObject(SS, OpenMode.ForRead), BlockReference).BlockId = ModelSpaceID Then
						'Object in MODELSPACE? Only Title-Blocks there... so we found our title-block
						BlockRefMdlSpace = TrAct.GetObject(SS, OpenMode.ForRead)
						Exit For
					End If
				Next
				If Not BlockRefMdlSpace Is Nothing Then
					' Val reads the leading digits of the attribute, so "04" becomes 5 and is
					' formatted "05"; an empty or non-numeric value gives 0, which becomes "01".
					Dim i As Integer = Val(TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, BlockRefMdlSpace.AttributeCollection, Me.AttNameTitle_AenderungNr))
					i += 1
					NewRevision = Format(i, "00")
					'Update new Revision-number
					TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlockRefMdlSpace.AttributeCollection, Me.AttNameTitle_AenderungNr, NewRevision, True)
				Else
					If LanguageCodeShort.ToUpper.StartsWith("DE") Then
						TORTERIOTools.MessageAdd2("Kein Schriftkopf im Modellbereich gefunden (" & AcadDocDB.Filename & ")")
					Else
						TORTERIOTools.MessageAdd2("No valid title block found in model-space (" & AcadDocDB.Filename & ")")
					End If
				End If
			Else
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					TORTERIOTools.MessageAdd2("Kein Schriftkopf gefunden (" & AcadDocDB.Filename & ")")
				Else
					TORTERIOTools.MessageAdd2("No valid title block found (" & AcadDocDB.Filename & ")")
				End If
			End If
		Else
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				TORTERIOTools.MessageAdd2("Keine gültige Blockdefinition für Schriftkopf (" & AcadDocDB.Filename & ")")
			Else
				TORTERIOTools.MessageAdd2("No valid blockdefinition for titleblock found (" & AcadDocDB.Filename & ")")
			End If
		End If
		'================================================================
		'================================================================
		'Add new revision-block
		'================================================================
		If Not String.IsNullOrEmpty(NewRevision) AndAlso blkTbl.Has(Blockname_Revision) Then
			Dim RevBlock As BlockTableRecord = TrAct.GetObject(blkTbl.Item(Blockname_Revision), OpenMode.ForRead)
			Dim BlockRefAll As ObjectIdCollection = RevBlock.GetBlockReferenceIds(True, True)
			' This count covers references in every space; the model-space filter below must still
			' leave exactly four.
			If Not BlockRefAll Is Nothing AndAlso BlockRefAll.Count >= 4 Then
				Dim BlockRefAllForSort As New SortedList(Of Double, BlockReference)
				For Each ObjIdX As ObjectId In BlockRefAll
					If ObjIdX.IsValid AndAlso Not ObjIdX.IsErased Then
						Dim BlkRefX As BlockReference = TrAct.GetObject(ObjIdX, OpenMode.ForRead)
						If BlkRefX.BlockId = ModelSpaceID Then
							' Rows are keyed by insertion Y, so index 0 is the lowest row and 3
							' the highest. Two rows at the same Y make Add throw, and the caller's
							' Catch handles it.
							BlockRefAllForSort.Add(BlkRefX.Position.Y, BlkRefX)
						End If
					End If
				Next
				If BlockRefAllForSort.Count = 4 Then
					Dim IdxToPrint As Integer = -1
					' Searching from the top row down finds the highest row whose date attribute
					' is filled; an empty date is what marks a row as free.
					For idx2 As Integer = 3 To 0 Step -1
						Dim BlockRefItem As BlockReference = BlockRefAllForSort.Values(idx2)
						Dim DateValue As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, BlockRefItem.AttributeCollection, Me.AttNameRev_Dat).Trim
						If Not String.IsNullOrEmpty(DateValue) Then
							IdxToPrint = idx2
							Exit For
						End If
					Next
					' With the top row filled, rows 1–3 are copied down into rows 0–2, dropping
					' row 0's old values, and the new entry goes into row 3.
					If IdxToPrint = 3 Then
						'Last date-value is already set, so move all block-attribute-values two one upper item
						For IdxX As Integer = 0 To 2
							TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlockRefAllForSort.Values(IdxX).AttributeCollection, _
																	   Me.AttNameRev_Nr, TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue( _
																	TrAct, BlockRefAllForSort.Values(IdxX + 1).AttributeCollection, Me.AttNameRev_Nr), True)
							TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlockRefAllForSort.Values(IdxX).AttributeCollection, _
																	   Me.AttNameRev_Text, TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue( _
																	TrAct, BlockRefAllForSort.Values(IdxX + 1).AttributeCollection, Me.AttNameRev_Text), True)
							TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlockRefAllForSort.Values(IdxX).AttributeCollection, _
																	   Me.AttNameRev_Dat, TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue( _
																	TrAct, BlockRefAllForSort.Values(IdxX + 1).AttributeCollection, Me.AttNameRev_Dat), True)
							TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlockRefAllForSort.Values(IdxX).AttributeCollection, _
																	   Me.AttNameRev_Gez, TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue( _
																	TrAct, BlockRefAllForSort.Values(IdxX + 1).AttributeCollection, Me.AttNameRev_Gez), True)
							TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlockRefAllForSort.Values(IdxX).AttributeCollection, _
																	   Me.AttNameRev_Gepr, TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue( _
																	TrAct, BlockRefAllForSort.Values(IdxX + 1).AttributeCollection, Me.AttNameRev_Gepr), True)
						Next
					Else
						' The new entry goes just above the last dated row: with rows 0 and 1
						' dated it goes into row 2, and with no dated row -1 becomes 0.
						IdxToPrint += 1
					End If
					'Add data to free block-attributes
					TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlockRefAllForSort.Values(IdxToPrint).AttributeCollection, _
															   Me.AttNameRev_Nr, NewRevision, True)
					TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlockRefAllForSort.Values(IdxToPrint).AttributeCollection, _
															   Me.AttNameRev_Text, RevBlockModificationText, True)
					TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlockRefAllForSort.Values(IdxToPrint).AttributeCollection, _
															   Me.AttNameRev_Dat, RevBlockDate, True)
					TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlockRefAllForSort.Values(IdxToPrint).AttributeCollection, _
															   Me.AttNameRev_Gez, RevBlockCreatorName, True)
					TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlockRefAllForSort.Values(IdxToPrint).AttributeCollection, _
															   Me.AttNameRev_Gepr, RevBlockProved, True)
				Else
					If LanguageCodeShort.ToUpper.StartsWith("DE") Then
						TORTERIOTools.MessageAdd2("Keine ausreichende Anzahl von Revisionsblöcken gefunden (4 Elemente erwartet) (" & AcadDocDB.Filename & ")")
					Else
						TORTERIOTools.MessageAdd2("No valid number of revision blocks found (4 items expected) (" & AcadDocDB.Filename & ")")
					End If
				End If
			Else
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					TORTERIOTools.MessageAdd2("Keine gültige Anzahl von Revisionsblöcken gefunden (<> 4 items) found (" & AcadDocDB.Filename & ")")
				Else
					TORTERIOTools.MessageAdd2("No valid number of revision blocks (<> 4 items) found (" & AcadDocDB.Filename & ")")
				End If
			End If
		Else
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				TORTERIOTools.MessageAdd2("Keine gültige Blockdefinition für Revisionsblöcke gefunden (" & AcadDocDB.Filename & ")")
			Else
				TORTERIOTools.MessageAdd2("No valid revision block definition found (" & AcadDocDB.Filename & ")")
			End If
		End If
		'================================================================

	End Sub

	''' <summary>
	''' Holds one layer's Like filter, full name and frozen/off state as captured before an xref was
	''' relinked.
	''' </summary>
	Friend Class myLayer
		Friend pLayerFilter As String = ""
		Friend pLayerName As String = ""
		Friend pIsFrozen As Boolean = False
		Friend pIsOff As Boolean = False
		Friend Sub New(ByVal LayerFilter As String, ByVal LayerName As String, ByVal IsFrozen As Boolean, ByVal IsOff As Boolean)
			pLayerFilter = LayerFilter
			pLayerName = LayerName
			pIsFrozen = IsFrozen
			pIsOff = IsOff
		End Sub
	End Class

#Region "USER-SETTINGS"
	Const ReplacePathForDWG As String = ""
	''' <summary>
	''' Master drawing paths, one per line; blank lines are ignored.
	''' </summary>
	Private pFileNamesMASTER As String = ""
	''' <summary>
	''' Relative paths are the default; the relative branch always writes ".\" plus the file name,
	''' since candidates sit in the master's folder.
	''' </summary>
	Private pXRefPathType As PathOption = PathOption.RelativePath
	<System.ComponentModel.Browsable(True)>
	<System.ComponentModel.DisplayName("Master DWG Files")>
	<System.ComponentModel.Description("Name Of files that have XRefs And should be scanned/updated." & vbCrLf & _
	 "Dateinamen der Master-DWG's, die XRefs enthalten und zu aktualisieren sind.")>
	<System.ComponentModel.Category("Function-Details")>
	<System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
	Public Property FileNamesMASTER() As String
		Get
			Return pFileNamesMASTER
		End Get
		Set(value As String)
			pFileNamesMASTER = value
		End Set
	End Property
	<System.ComponentModel.Browsable(True)>
	<System.ComponentModel.DisplayName("Path-Types to save")>
	<System.ComponentModel.Description("Defines if the paths of the changed files should be saved as 'absolute paths' or 'relative paths'." & vbCrLf & _
	 "Gibt an, ob die geänderten Referenzen mit Pfadtyp 'absolut' oder 'relativ' gespeichert werden sollen.")>
	<System.ComponentModel.Category("Function-Details")>
	<System.ComponentModel.TypeConverter(GetType(CBoxToolsCAD.CBoxTypeConverters.AcXrefPathtypeConverter))>
	Public Property XRefPathType() As PathOption
		Get
			Return pXRefPathType
		End Get
		Set(value As PathOption)
			pXRefPathType = value
		End Set
	End Property

	''' <summary>
	''' Block and attribute names that increaseRevision looks up: the title block with its revision
	''' attribute, and the revision-row block with number, text, date, drawn-by and checked-by
	''' attributes.
	''' </summary>
	Const Blockname_TitleBlock As String = "sk-edms_elvonia-pk_standard_ohne-aenderungen"
	Const AttNameTitle_AenderungNr As String = "AE"
	Const Blockname_Revision As String = "sk-edms_aenderung_block"
	Const AttNameRev_Nr As String = "AENR"
	Const AttNameRev_Text As String = "AEND-TEXT"
	Const AttNameRev_Dat As String = "DAT"
	Const AttNameRev_Gez As String = "GEZ"
	Const AttNameRev_Gepr As String = "GEPR"

	'REV-Block: Type of Revision
	Private pRevBlockModificationText As String = ""
	''' <summary>
	''' Written as is into the text attribute of the new revision row; an empty value leaves that
	''' attribute empty.
	''' </summary>
	<System.ComponentModel.Browsable(True)>
	<System.ComponentModel.DisplayName("Rev-Block: Type of Revision")>
	<System.ComponentModel.Description("Revision-Block: Text to use for 'Type of Revision'." & vbCrLf & _
	 "Revisionsblock: Text für 'Art der Änderung'")>
	<System.ComponentModel.Category("Function-Details")>
	Public Property RevBlockModificationText() As String
		Get
			Return pRevBlockModificationText
		End Get
		Set(value As String)
			pRevBlockModificationText = value
		End Set
	End Property

	'REV-Block: Date of Revision
	Private pRevBlockDate As String = ""
	''' <summary>
	''' Stored as typed, with no date format check. If left empty, the new row's date attribute
	''' stays empty, so the next run treats that row as free and writes over it.
	''' </summary>
	<System.ComponentModel.Browsable(True)>
	<System.ComponentModel.DisplayName("Rev-Block: Date of Revision")>
	<System.ComponentModel.Description("Revision-Block: Date of Revision (DD.MM.YY)." & vbCrLf & _
	 "Revisionsblock: Datum der Änderung (TT.MM.JJ)")>
	<System.ComponentModel.Category("Function-Details")>
	Public Property RevBlockDate() As String
		Get
			Return pRevBlockDate
		End Get
		Set(value As String)
			pRevBlockDate = value
		End Set
	End Property

	'REV-Block: Creator of Revision
	Private pRevBlockCreatorName As String = ""
	''' <summary>
	''' Written into the drawn-by attribute of the new revision row.
	''' </summary>
	<System.ComponentModel.Browsable(True)>
	<System.ComponentModel.DisplayName("Rev-Block: Creator of Revision")>
	<System.ComponentModel.Description("Revision-Block: Name of Creator" & vbCrLf & _
	 "Revisionsblock: Name des Erstellers")>
	<System.ComponentModel.Category("Function-Details")>
	Public Property RevBlockCreatorName() As String
		Get
			Return pRevBlockCreatorName
		End Get
		Set(value As String)
			pRevBlockCreatorName = value
		End Set
	End Property

	'REV-Block: Revision proved by
	Private pRevBlockProved As String = ""
	''' <summary>
	''' Written into the checked-by attribute of the new revision row.
	''' </summary>
	<System.ComponentModel.Browsable(True)>
	<System.ComponentModel.DisplayName("Rev-Block: Revision proved by")>
	<System.ComponentModel.Description("Revision-Block: Revision proved by" & vbCrLf & _
	 "Revisionsblock: geprüft von")>
	<System.ComponentModel.Category("Function-Details")>
	Public Property RevBlockProved() As String
		Get
			Return pRevBlockProved
		End Get
		Set(value As String)
			pRevBlockProved = value
		End Set
	End Property
#End Region

End Class
