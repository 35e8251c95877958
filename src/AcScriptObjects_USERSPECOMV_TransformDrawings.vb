' Copies the model-space objects of the open drawing that pass the layer, object-type and
' block-name filters into a side database, moves them from one coordinate system or unit setting
' to another, and saves that database as a new DWG. executeFunction checks the template and
' destination file, builds a selection filter, and clones the selected objects. It then sets the
' destination units and hands the side database and its open transaction to one
' transferModelspace_ function, chosen by the CSCurrent and CSDestination texts. Each transfer
' function builds a scaling, a displacement and a rotation matrix and applies them in a fixed
' order to every entity in the destination model space. The property grid fills the settings
' through the public properties, and CoordSystemsConverter supplies the list of coordinate system
' names.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports CBoxToolsCAD.CBoxConstants
Imports CBoxToolsCAD.CBoxAcadUtils
Imports CBoxToolsCAD.CBoxTypeConverters
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOHelpers

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

Imports Autodesk.AutoCAD.Colors

''' <summary>
''' Settings live in the private p-fields near the end of the class. executeFunction and the
''' transfer functions read those fields directly, and values reach them through the property
''' setters without any check.
''' </summary>
<Serializable>
Public Class AcScriptObjects_USERSPECOMV_TransformDrawings
    Inherits CBoxBase


#Region " ''' Module-Property"

    ''' <summary>
    ''' German text is returned when the short language code starts with DE, in any letter case;
    ''' every other code gets English.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Transformation DWG (ELVONIA Koordinatensysteme)"
            Else
                Return "Transform DWG (ELVONIA Coordinate Systems)"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Puts the group name from AcScriptItemGroupName and a line break in front of the same text
    ''' that AcScriptItemName returns.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " _
                       & vbNewLine _
                       & "Transformation DWG (ELVONIA Koordinatensysteme)"
            Else
                Return AcScriptItemGroupName & ": " _
                       & vbNewLine _
                       & "Transform DWG (ELVONIA Coordinate Systems)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        '!!! Change only in CBoxConstants.CBoxGroupName_USERSPECOMV
        Get
            ' Indexes the group-name table by LanguageCodeAsInt, so the group text follows the
            ' same language setting as the other texts.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPECOMV(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Returns the same strings as AcScriptItemName under the same language test.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Transformation DWG (ELVONIA Koordinatensysteme)"
            Else
                Return "Transform DWG (ELVONIA Coordinate Systems)"
            End If
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        ' Builds a two-line description, choosing German or English by the same DE prefix test
        ' used throughout the class.
        Dim TempS As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            TempS = "Diese Funktion transformiert Zeichnungen zwischen ELVONIA Koordinatensystemen und GaußKrüger"
            TempS &= vbNewLine & "Aktuell unterstützt VELRAREN-Schwechat-West/VELRAREN-Schwechat-Ost/Gauß-Krüger M34."
        Else
            TempS = "This function transforms drawing content between ELVONIA coordinate systems"
            TempS &= vbNewLine & "Currently supported are ELVONIA-Schwechat-West/ELVONIA-Schwechat-Ost/Gauß-Krüger M34."
        End If
        Return TempS
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*,OMVINT_*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        'The Date in the format YYYY-MM-DD should be in the rough timeframe when the function was introduced to the CBOX first (i.e. it should not change when expanding funcitonality, etc..!!!)
        Get
            Return "2020-02-26"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        'The Date in the format YYYY-MM-DD should be in the when the function was updated in any way the last time, i.e. should contain the most recent update date !!!
        Get
            Return "2021-04-27"
        End Get
    End Property

    ' ''' The following public function "initAssembly(byval Path string) as boolean"
    ' ''' is used for initalisation of the assembly by the CBOX Code
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean

        ' Nothing inside the Try can fail, so this always returns True; the Path argument is not
        ' read.
        Dim TempBool As Boolean = False
        Try

            TempBool = True

        Catch ex As Exception

        End Try

        Return TempBool

    End Function

    ' ''' The following public function "execute(byval Path string) as boolean"
    ' ''' is used to execute the task. 
    Public Overrides Function executeFunction(Optional ByVal AcadDoc As Document = Nothing) As Boolean

        ' Each failed check sets Success to False, and later steps run only while it stays True.
        Dim Success As Boolean = True

        ' When IsActivated fails for this assembly, no file or database is touched and only the
        ' not-activated message is posted.
        If Me.IsActivated(Assembly.GetExecutingAssembly()) Then

            ' Becomes True only when a template name is given and that file exists; an empty name
            ' means a default drawing is created instead.
            Dim DestTemplate As Boolean = False
            Dim DestFile As String = ""

            If Success Then
                If String.IsNullOrEmpty(pDestTemplateFileName) Then
                    DestTemplate = False
                ElseIf My.Computer.FileSystem.FileExists(pDestTemplateFileName) = True Then
                    DestTemplate = True
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Vorlagedatei existert nicht: " & pDestTemplateFileName)
                    Else
                        MessageAdd2("Template-File does not exist: " & pDestTemplateFileName)
                    End If
                    'False 
                    Success = False
                End If
            End If

            If Success Then
                ' Trim is applied before the empty test, so a name made only of spaces counts as
                ' missing.
                If String.IsNullOrEmpty(pDestFilename.Trim) Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Kein Zieldateiname angegeben")
                    Else
                        MessageAdd2("No destination filename defined")
                    End If
                    'False 
                    Success = False
                Else
                    ' convertFileName replaces the <<DRAWINGNAME>> token with the current
                    ' drawing's name and folder. When the token is used but the drawing's filename
                    ' does not end in .DWG, it posts its own message and returns an empty string.
                    DestFile = convertFileName(pDestFilename, AcadDoc.Database, MsgTypes.Wrn_1 + MsgTypes.Err_2 + MsgTypes.Err_3)
                    If String.IsNullOrEmpty(DestFile) Then
                        'No valid destination filename, message already issued
                        Success = False
                    ElseIf My.Computer.FileSystem.FileExists(DestFile) = True Then
                        ' Without overwrite permission, an existing file stops the run before any
                        ' database is opened.
                        If pDestFileOverwrite = False Then
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                MessageAdd2("Zieldatei existiert bereits:" & DestFile)
                            Else
                                MessageAdd2("Destination file already exists: " & DestFile)
                            End If
                            'False 
                            Success = False
                        Else
                            'Try to DeleteFile
                            Try
                                ' Delete errors are swallowed here; the FileExists test right
                                ' after decides whether the path is free. The old file is removed
                                ' before the copy and transform run, so a later failure leaves no
                                ' file at this path.
                                My.Computer.FileSystem.DeleteFile(DestFile)
                            Catch EX As Exception

                            End Try

                            If My.Computer.FileSystem.FileExists(DestFile) = True Then
                                'Unable to Delete/Overwrite
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    MessageAdd2("Zieldatei kann nicht gelöscht/überschrieben werden:" & DestFile)
                                Else
                                    MessageAdd2("Destination file can not be deleted/overwritten: " & DestFile)
                                End If
                                'False 
                                Success = False
                            End If

                        End If
                    End If
                End If
            End If

            If Success Then

                ' Declared outside the Try so the Finally block can dispose whichever of these
                ' were created, however far the Try got before an exception.
                Dim LOCK1 As DocumentLock = Nothing
                Dim TR1 As Transaction = Nothing
                Dim DBDest As Database = Nothing
                Dim TRDest As Transaction = Nothing

                Try


                    ' The source document stays locked and a transaction stays open on its
                    ' database through selection and cloning, until the Finally block releases
                    ' them.
                    LOCK1 = AcadDoc.LockDocument
                    TR1 = AcadDoc.Database.TransactionManager.StartTransaction

                    Dim MS1 As BlockTableRecord = getModelSpace(TR1, AcadDoc.Database, OpenMode.ForRead)


                    If DestTemplate Then
                        ' A database built with False as its first argument has no default
                        ' content, so ReadDwgFile can fill it from the template. The template is
                        ' opened read-only with sharing, so the template file itself is not
                        ' written.
                        DBDest = New Database(False, True)
                        ' Read the DWG into a side database
                        DBDest.ReadDwgFile(pDestTemplateFileName, FileOpenMode.OpenForReadAndAllShare, True, "")
                        ' CloseInput(True) loads all template objects into memory and releases the
                        ' template file.
                        DBDest.CloseInput(True)
                    Else
                        ' Without a template, a default drawing with the standard symbol tables is
                        ' built in memory.
                        DBDest = New Database(True, True)
                    End If


                    ' Cloned objects are appended to this model space of the side database, not to
                    ' the source drawing.
                    Dim MS_Dest As ObjectId = getModelSpaceID(DBDest)


                    ' Semicolons are turned into commas because selection-filter strings separate
                    ' alternative wildcard patterns with commas; e.g. 'walls;doors' becomes
                    ' 'WALLS,DOORS'.
                    Dim LayerFilter As String = pSourceLayerFilter.Trim.Replace(";", ",").ToUpper
                    ' A value made only of separators, such as ';;', counts as no layer filter.
                    Dim UseLayer As Boolean = Not (String.IsNullOrEmpty(LayerFilter.Replace(",", "")))
                    Dim ObjecttypeFilter As String = pSourceObjecttypeFilter.Trim.Replace(";", ",").ToUpper
                    ' An object-type filter of only '*' and separators would match every type, so
                    ' it is left out of the filter.
                    Dim UseObjecttype As Boolean = Not String.IsNullOrEmpty(ObjecttypeFilter.Replace(",", "").Replace("*", ""))
                    Dim BlocknameFilter As String = pSourceBlocknameFilter.Trim.Replace(";", ",").ToUpper
                    ' The block-name filter is used only when INSERT is one whole comma-separated
                    ' item of the object-type filter. E.g. 'LINE;INSERT' qualifies, while
                    ' 'INSERTX' or an empty type filter does not, and then block names are
                    ' ignored.
                    Dim UseBlockname As Boolean = (Not (String.IsNullOrEmpty(BlocknameFilter.Replace(",", "")))) AndAlso ("," & ObjecttypeFilter & ",").Contains(",INSERT,")

                    ' The filter array starts empty and each ReDim Preserve grows it by one.
                    ' GetLength(0) is the current length and becomes the new upper bound, so the
                    ' first entry lands at index 0.
                    Dim pTVs() As TypedValue = {}
                    ReDim Preserve pTVs(pTVs.GetLength(0))
                    ' The layout-name entry is always present and limits the selection to
                    ' model-space objects. The optional entries below are combined with it, so an
                    ' object must match all of them.
                    pTVs(pTVs.GetUpperBound(0)) = New TypedValue(DxfCode.LayoutName, "Model")

                    If UseLayer Then
                        ReDim Preserve pTVs(pTVs.GetLength(0))
                        pTVs(pTVs.GetUpperBound(0)) = New TypedValue(DxfCode.LayerName, LayerFilter)
                    End If
                    If UseObjecttype Then
                        ReDim Preserve pTVs(pTVs.GetLength(0))
                        pTVs(pTVs.GetUpperBound(0)) = New TypedValue(DxfCode.Start, ObjecttypeFilter)
                    End If
                    If UseBlockname Then
                        ReDim Preserve pTVs(pTVs.GetLength(0))
                        pTVs(pTVs.GetUpperBound(0)) = New TypedValue(DxfCode.BlockName, BlocknameFilter)
                    End If

                    Dim Pfselect As New SelectionFilter(pTVs)
                    ' SelectAll scans the whole source drawing without user interaction.
                    Dim Res1 As PromptSelectionResult = AcadDoc.Editor.SelectAll(Pfselect)

                    ' Only an OK status with at least one id counts as a result. Any other
                    ' outcome, including a selection that finds nothing, goes to the 'no objects
                    ' found' branch.
                    If (Res1 IsNot Nothing) AndAlso (Res1.Status = PromptStatus.OK) AndAlso (Res1.Value IsNot Nothing) AndAlso
                        (Res1.Value.GetObjectIds.Length > 0) Then
                        'Got result

                        'Part1 Check the Units
                        If (pCSDestination.ToUpper.Contains("(MM)")) AndAlso
                            (DBDest.Insunits <> UnitsValue.Millimeters) Then

                            ' Destination units follow the marker in the destination name: '(mm)'
                            ' sets millimetres and '(m)' sets metres. A name with neither, such as
                            ' 'DHDN/3 GK Zone 4', leaves the template's or default drawing's units
                            ' unchanged. Each change is made in its own short transaction,
                            ' committed before the copy transaction starts.
                            TRDest = DBDest.TransactionManager.StartTransaction()
                            DBDest.Insunits = UnitsValue.Millimeters
                            TRDest.Commit()
                            TRDest.Dispose()
                        ElseIf (pCSDestination.ToUpper.Contains("(M)")) AndAlso
                            (DBDest.Insunits <> UnitsValue.Meters) Then

                            TRDest = DBDest.TransactionManager.StartTransaction()
                            DBDest.Insunits = UnitsValue.Meters
                            TRDest.Commit()
                            TRDest.Dispose()
                        End If

                        'Part2 Copy
                        TRDest = DBDest.TransactionManager.StartTransaction()

                        ' Only the selected ids are passed in; objects they depend on, such as
                        ' their layers or block definitions, are brought along by the clone.
                        Dim ObjIDCol As New ObjectIdCollection(Res1.Value.GetObjectIds)
                        Dim IdMap1 As New IdMapping
                        ' DuplicateRecordCloning.Ignore keeps the destination's existing
                        ' symbol-table records when names collide. For example, a layer already
                        ' defined in the template keeps the template's settings.
                        AcadDoc.Database.WblockCloneObjects(ObjIDCol, MS_Dest, IdMap1, DuplicateRecordCloning.Ignore, False)

                        '#################################################################################################################
                        'DO the transformation
                        If CSCurrent.ToUpper Like "ELVONIA-SCHWECHAT-*" AndAlso pCSDestination.ToUpper = "GK-M34 (M)" Then
                            Success = transferModelspace_toGKM34(DBDest, TRDest)
                        ElseIf CSCurrent.ToUpper Like "ELVONIA-LOBAU*" AndAlso pCSDestination.ToUpper = "GK-M34 (M)" Then
                            ' Lobau sources share the GK-M34 function, which picks the Lobau
                            ' reference points from the source name.
                            Success = transferModelspace_toGKM34(DBDest, TRDest)
                        ElseIf CSCurrent.ToUpper Like "BURGHAUSEN*" AndAlso pCSDestination.ToUpper = "DHDN/3 GK ZONE 4" Then
                            ' Burghausen sources of either unit are accepted only with the exact
                            ' destination 'DHDN/3 GK Zone 4'.
                            Success = transferModelspace_toDHDN3GKZone4(DBDest, TRDest)
                        ElseIf pCSCurrent.ToUpper = "GK-M34 (M)" AndAlso pCSDestination.ToUpper Like "ELVONIA-SCHWECHAT-*" Then
                            ' Picks the West or Ost reference points from pCSDestination.
                            Success = transferModelspace_toSchwechatWest(DBDest, TRDest)
                        ElseIf pCSCurrent.ToUpper = "GK-M34 (M)" AndAlso pCSDestination.ToUpper Like "ELVONIA-LOBAU*" Then
                            ' The way back from GK-M34 to Lobau uses the inverted Lobau transform.
                            Success = transferModelspace_toLobau(DBDest, TRDest)
                        Else
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                ' The message quotes the raw property texts, so the user sees
                                ' which pair was rejected.
                                MessageAdd2("Transformation von " & pCSCurrent & " zu " & pCSDestination & " noch nicht unterstützt, bitte Ingenieur Studio ALSAVEX kontaktieren.")
                            Else
                                MessageAdd2("Transformation from " & pCSCurrent & " to " & pCSDestination & " not supported yet, please contact Ingenieur Studio ALSAVEX.")
                            End If
                            'False 
                            Success = False
                        End If


                        ' Only a transformed copy is committed and saved. The commit comes before
                        ' SaveAs, so the saved file contains the transformed copy.
                        If Success Then
                            ' TRDest is set to Nothing after disposal so the Finally block does
                            ' not dispose it a second time.
                            TRDest.Commit()
                            TRDest.Dispose()
                            TRDest = Nothing


                            'Save the Part as DWG file
                            DBDest.SaveAs(DestFile, DwgVersion.Current)
                            ' CloseInput is called again in the Finally block inside a Try, which
                            ' ignores any error from the repeated call.
                            DBDest.CloseInput(True)
                        End If

                    Else
                        'failed to select anything
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            ' Reached when the filters match nothing in model space or the
                            ' selection did not return OK.
                            MessageAdd2("Keine Objekte entsprechend Filtereinstellungen vorhanden.")
                        Else
                            MessageAdd2("No objects found matching the filter criteria.")
                        End If
                        'False 
                        Success = False
                    End If


                Catch EXC As Exception
                    'Unknown Error occurred
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        ' Exceptions from reading the template, cloning, setting units or SaveAs
                        ' land here. The exception object is passed on to MessageAdd2 with the
                        ' text.
                        MessageAdd2("Unbekannter Fehler aufgetreten.", EXC)
                    Else
                        MessageAdd2("Unknown error occured.", EXC)
                    End If
                    'False 
                    Success = False
                Finally

                    ' TR1 is never committed, so disposing it simply ends it. The lock is released
                    ' after the transaction, in reverse of the order they were taken.
                    If Not (TR1 Is Nothing) Then
                        TR1.Dispose()
                        TR1 = Nothing
                    End If

                    If Not (LOCK1 Is Nothing) Then
                        LOCK1.Dispose()
                        LOCK1 = Nothing
                    End If

                    ' TRDest is still set here only when the copy transaction was not committed,
                    ' e.g. after a failed or unsupported transform. Disposing it discards the
                    ' clone and any partly applied transform.
                    If Not (TRDest Is Nothing) Then
                        TRDest.Dispose()
                        TRDest = Nothing
                    End If

                    ' The side database is disposed whether or not it was saved. Errors from
                    ' closing or disposing it are ignored, so they do not change Success.
                    If Not (DBDest Is Nothing) Then
                        Try
                            DBDest.CloseInput(True)
                        Catch
                        End Try
                        Try
                            DBDest.Dispose()
                        Catch
                        End Try
                    End If

                End Try


            End If

        Else
            ' Funktion nicht aktiviert 
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The message includes the reg-app constant and this assembly's name.
                MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly().GetName().Name & ").")
            Else
                MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly().GetName().Name & ").")
            End If
            'False 
            Success = False
        End If

        ' True only when every check passed, the transform succeeded and SaveAs wrote the
        ' destination file.
        Return Success

    End Function

#End Region

#Region " ''' MAIN FUCTION "

    ''' <summary>
    ''' Maps each model-space entity forward in three steps: scale about the origin by the unit
    ''' ratio, move by the vector from FromP to ToP, then rotate about ToP. Because the rotation
    ''' centre is ToP, a point at FromP (after scaling) ends exactly at ToP. Every other point keeps
    ''' its offset from FromP, turned about ToP by the given angle.
    ''' </summary>
    Private Function transferModelspace_toDHDN3GKZone4(ByRef DB As Database, ByRef TrAct As Transaction) As Boolean

        Dim Success As Boolean = True

        ' The unit ratio is source metres per unit divided by destination metres per unit. E.g.
        ' Burghausen (mm) to DHDN/3 GK Zone 4 gives 0.001 / 1 = 0.001, so 2263275 mm becomes
        ' 2263.275 before the shift.
        Dim MatrixScaling As Matrix3d = Matrix3d.Scaling((SourceUnitsToMeterScaling() / DestUnitsToMeterScaling), Point3d.Origin)

        Dim FromP As New Point3d(2263.275, 1324.563, 0.0)
        Dim ToP As New Point3d(4563017.962, 5339555.453, 0.0)
        Dim MatrixDispl As Matrix3d = Matrix3d.Displacement(FromP.GetVectorTo(ToP))

        ' The degree value goes through DEG2RAD because Matrix3d.Rotation takes radians. A
        ' negative angle about +Z turns clockwise when seen from above.
        Dim AngleShift As Double = CBoxToolsCAD.CBoxConstants.DEG2RAD(-12.791723235099324)
        Dim MatrixRotate As Matrix3d = Matrix3d.Rotation(AngleShift, New Vector3d(0, 0, 1), ToP)

        ' Opened through the caller's transaction, so every edit stays in TRDest and is kept only
        ' if the caller commits it.
        Dim MS1 As BlockTableRecord = getModelSpace(TrAct, DB, OpenMode.ForRead)

        Try
            For Each obid1 As ObjectId In MS1
                If obid1.IsValid AndAlso (Not obid1.IsErased) Then
                    ' Opened for write with openErased False and forceOpenOnLockedLayer True, so
                    ' entities on locked layers are transformed too.
                    Dim TEnt As Entity = TrAct.GetObject(obid1, OpenMode.ForWrite, False, True)

                    ' Order matters: scaling first brings FromP into metres before the shift, and
                    ' rotating last about ToP keeps the reference point fixed. Swapping the steps
                    ' would place the drawing elsewhere.
                    TEnt.TransformBy(MatrixScaling)
                    TEnt.TransformBy(MatrixDispl)
                    TEnt.TransformBy(MatrixRotate)

                End If
            Next
        Catch EX As Exception
            ' An exception stops the loop with some entities already moved. The caller then does
            ' not commit, so those partial changes are discarded when TRDest is disposed.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler beim Transformieren aufgetreten.", EX)
            Else
                MessageAdd2("Exception occured while transforming.", EX)
            End If
            'False 
            Success = False
        End Try

        Return Success

    End Function
    ''' <summary>
    ''' Undoes the forward Schwechat transform of transferModelspace_toGKM34. The inverted rotation
    ''' about ToP and the inverted displacement are applied in reverse order, then the unit scaling.
    ''' Tracing ToP: the rotation leaves it in place, the shift moves it to FromP, and a '(mm)'
    ''' destination scales 12004.0417564277 by 1000 to 12004041.7564277.
    ''' </summary>
    Private Function transferModelspace_toSchwechatWest(ByRef DB As Database, ByRef TrAct As Transaction) As Boolean

        Dim Success As Boolean = True

        ' The caller sends only the exact source 'GK-M34 (m)' here, so the ratio is 1 /
        ' DestUnitsToMeterScaling: 1 for '(m)' and 1000 for '(mm)'.
        Dim MatrixScaling As Matrix3d = Matrix3d.Scaling((SourceUnitsToMeterScaling() / DestUnitsToMeterScaling), Point3d.Origin)

        Dim MatrixDispl As New Matrix3d
        Dim MatrixRotate As New Matrix3d

        Dim FromP As New Point3d(12004.0417564277, 333816.730420314, 0.0)
        Dim ToP As New Point3d(4560578, 5339804, 0.0)
        ' The inverse of a displacement is the same shift with the opposite vector, from ToP back
        ' to FromP. These West values are the defaults and are replaced below for an Ost or East
        ' destination.
        MatrixDispl = Matrix3d.Displacement(FromP.GetVectorTo(ToP)).Inverse

        ' The inverse of a rotation by -10.57479268 degrees about ToP is a turn by the same amount
        ' the other way about the same point.
        MatrixRotate = Matrix3d.Rotation(-10.57479268 * (Math.PI / 180.0), New Vector3d(0, 0, 1), ToP).Inverse

        ' The inverse of the forward transform in transferModelspace_toGKM34, so the Ost destination
        ' takes the reference points and rotation of that function's Ost branch.
        If pCSDestination.ToUpper.Contains("SCHWECHAT-EAST") OrElse pCSDestination.ToUpper.Contains("SCHWECHAT-OST") Then
            FromP = New Point3d(11621.9840372637, 334671.315508356, 0.0)
            ToP = New Point3d(4561276.52, 5339843.61, 0.0)
            MatrixDispl = Matrix3d.Displacement(FromP.GetVectorTo(ToP)).Inverse
            MatrixRotate = Matrix3d.Rotation(-19.3089768397 * (Math.PI / 180.0), New Vector3d(0, 0, 1), ToP).Inverse
        End If

        Dim MS1 As BlockTableRecord = getModelSpace(TrAct, DB, OpenMode.ForRead)

        Try
            For Each obid1 As ObjectId In MS1
                If obid1.IsValid AndAlso (Not obid1.IsErased) Then
                    Dim TEnt As Entity = TrAct.GetObject(obid1, OpenMode.ForWrite, False, True)

                    ' Reverse of the forward order. The rotation is undone while points are still
                    ' in GK-M34 coordinates around ToP, then the shift is undone, and scaling
                    ' comes last so the centre and shift stay in metres.
                    TEnt.TransformBy(MatrixRotate)
                    TEnt.TransformBy(MatrixDispl)
                    TEnt.TransformBy(MatrixScaling)

                End If
            Next
        Catch EX As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler beim Transformieren aufgetreten.", EX)
            Else
                MessageAdd2("Exception occured while transforming.", EX)
            End If
            'False 
            Success = False
        End Try

        Return Success

    End Function
    ''' <summary>
    ''' Undoes the Lobau branch of transferModelspace_toGKM34 in the same reverse order as the
    ''' Schwechat inverse: inverted rotation about ToP, inverted shift, then unit scaling.
    ''' </summary>
    Private Function transferModelspace_toLobau(ByRef DB As Database, ByRef TrAct As Transaction) As Boolean

        Dim Success As Boolean = True

        Dim MatrixScaling As Matrix3d = Matrix3d.Scaling((SourceUnitsToMeterScaling() / DestUnitsToMeterScaling), Point3d.Origin)

        Dim MatrixDispl As New Matrix3d
        Dim MatrixRotate As New Matrix3d

        Dim FromP As New Point3d(9870.668621, 336334.893728, 0.0)
        ' ToP is FromP moved by +2500 in X, so the inverse displacement shifts every point by
        ' (-2500, 0, 0).
        Dim ToP As New Point3d(9870.668621 + 2500, 336334.893728, 0.0)

        MatrixDispl = Matrix3d.Displacement(FromP.GetVectorTo(ToP)).Inverse

        ' Inverting the rotation by -43.2038369806001 degrees gives the same turn in the opposite
        ' direction about the shifted point ToP.
        MatrixRotate = Matrix3d.Rotation(-43.2038369806001 * (Math.PI / 180.0), New Vector3d(0, 0, 1), ToP).Inverse

        Dim MS1 As BlockTableRecord = getModelSpace(TrAct, DB, OpenMode.ForRead)

        Try
            For Each obid1 As ObjectId In MS1
                If obid1.IsValid AndAlso (Not obid1.IsErased) Then
                    Dim TEnt As Entity = TrAct.GetObject(obid1, OpenMode.ForWrite, False, True)

                    ' Same reverse order as the Schwechat inverse, so a point at ToP ends at FromP
                    ' before the unit scaling.
                    TEnt.TransformBy(MatrixRotate)
                    TEnt.TransformBy(MatrixDispl)
                    TEnt.TransformBy(MatrixScaling)

                End If
            Next
        Catch EX As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler beim Transformieren aufgetreten.", EX)
            Else
                MessageAdd2("Exception occured while transforming.", EX)
            End If
            'False 
            Success = False
        End Try

        Return Success

    End Function
    ''' <summary>
    ''' Forward transform to GK-M34. The source name picks a reference pair and an angle, then every
    ''' model-space entity is scaled, moved from FromP to ToP and rotated about ToP. A GK-M34 source
    ''' gets identity shift and rotation, leaving only the unit scaling. Any other source posts a
    ''' message and returns False before any entity is changed.
    ''' </summary>
    Private Function transferModelspace_toGKM34(ByRef DB As Database, ByRef TrAct As Transaction) As Boolean

        Dim Success As Boolean = True

        ' E.g. Schwechat-West (mm) to GK-M34 (m) gives 0.001 / 1 = 0.001, so FromP written in
        ' millimetres becomes FromP in metres, then ToP after the shift.
        Dim MatrixScaling As Matrix3d = Matrix3d.Scaling((SourceUnitsToMeterScaling() / DestUnitsToMeterScaling), Point3d.Origin)

        Dim MatrixDispl As New Matrix3d
        Dim MatrixRotate As New Matrix3d

        ' The branch tests use Contains on the upper-cased name, so both (m) and (mm) variants
        ' reach the same pair. For Schwechat-Ost, both the EAST and OST spellings are accepted.
        If pCSCurrent.ToUpper.Contains("SCHWECHAT-WEST") Then
            Dim FromP As New Point3d(12004.0417564277, 333816.730420314, 0.0)
            Dim ToP As New Point3d(4560578, 5339804, 0.0)

            MatrixDispl = Matrix3d.Displacement(FromP.GetVectorTo(ToP))
            ' The rotation centre is ToP, after the shift, so the reference point maps exactly and
            ' the rest of the drawing turns around it.
            MatrixRotate = Matrix3d.Rotation(-10.57479268 * (Math.PI / 180.0), New Vector3d(0, 0, 1), ToP)

        ElseIf pCSCurrent.ToUpper.Contains("SCHWECHAT-EAST") OrElse pCSCurrent.ToUpper.Contains("SCHWECHAT-OST") Then
            Dim FromP As New Point3d(11621.9840372637, 334671.315508356, 0.0)
            Dim ToP As New Point3d(4561276.52, 5339843.61, 0.0)
            MatrixDispl = Matrix3d.Displacement(FromP.GetVectorTo(ToP))
            MatrixRotate = Matrix3d.Rotation(-19.3089768397 * (Math.PI / 180.0), New Vector3d(0, 0, 1), ToP)

        ElseIf pCSCurrent.ToUpper.Contains("LOBAU") Then

            Dim FromP As New Point3d(9870.668621, 336334.893728, 0.0)

            Dim ToP As New Point3d(9870.668621 + 2500, 336334.893728, 0.0)
            MatrixDispl = Matrix3d.Displacement(FromP.GetVectorTo(ToP))
            MatrixRotate = Matrix3d.Rotation(-43.2038369806001 * (Math.PI / 180.0), New Vector3d(0, 0, 1), ToP)

        ElseIf pCSCurrent.ToUpper.Contains("GK-M34") Then
            ' A zero vector and a zero angle make both matrices identity.
            Dim FromP As New Point3d(0, 0, 0.0)
            Dim ToP As New Point3d(0, 0, 0.0)
            MatrixDispl = Matrix3d.Displacement(FromP.GetVectorTo(ToP))
            MatrixRotate = Matrix3d.Rotation((0.0 * (Math.PI / 180.0)), New Vector3d(0, 0, 1), New Point3d(0, 0, 0))
        Else
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Transformation von " & CSCurrent & " noch nicht unterstüzt")
            Else
                MessageAdd2("Transformation from " & CSCurrent & " not supported yet")
            End If
            'False 
            Success = False
        End If

        ' Opened before the Success test; the loop below runs only when a source branch set the
        ' matrices.
        Dim MS1 As BlockTableRecord = getModelSpace(TrAct, DB, OpenMode.ForRead)

        If Success Then

            Try
                For Each obid1 As ObjectId In MS1
                    If obid1.IsValid AndAlso (Not obid1.IsErased) Then
                        Dim TEnt As Entity = TrAct.GetObject(obid1, OpenMode.ForWrite, False, True)

                        ' Same scale, shift, rotate order as the DHDN function, so each FromP
                        ' lands on its ToP.
                        TEnt.TransformBy(MatrixScaling)
                        TEnt.TransformBy(MatrixDispl)
                        TEnt.TransformBy(MatrixRotate)

                    End If
                Next
            Catch EX As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler beim Transformieren aufgetreten.", EX)
                Else
                    MessageAdd2("Exception occured while transforming.", EX)
                End If
                'False 
                Success = False
            End Try
        End If

        Return Success

    End Function


#End Region

#Region " ''' BackendFUCTIONS "


    ''' <summary>
    ''' Gives the property grid a fixed drop-down of coordinate system names. The three arrays are
    ''' parallel: one index holds the stored value and its German and English display texts, so all
    ''' three must keep the same length and order. The German texts equal the stored values, while
    ''' the English ones show 'East' where the stored value says 'Ost'.
    ''' </summary>
    Private Class CoordSystemsConverter
        Inherits StringConverter

        Private pValuesToUse() As String = {"GK-M34 (m)", "ELVONIA-Schwechat-West (m)", "ELVONIA-Schwechat-Ost (m)", "ELVONIA-Schwechat-West (mm)", "ELVONIA-Schwechat-Ost (mm)", "DHDN/3 GK Zone 4", "Burghausen (mm)", "Burghausen (m)", "ELVONIA-Lobau (mm)", "ELVONIA-Lobau (m)"}
        Private pValuesToShowDE() As String = {"GK-M34 (m)", "ELVONIA-Schwechat-West (m)", "ELVONIA-Schwechat-Ost (m)", "ELVONIA-Schwechat-West (mm)", "ELVONIA-Schwechat-Ost (mm)", "DHDN/3 GK Zone 4", "Burghausen (mm)", "Burghausen (m)", "ELVONIA-Lobau (mm)", "ELVONIA-Lobau (m)"}
        Private pValuesToShowEN() As String = {"GK-M34 (m)", "ELVONIA-Schwechat-West (m)", "ELVONIA-Schwechat-East (m)", "ELVONIA-Schwechat-West (mm)", "ELVONIA-Schwechat-East (mm)", "DHDN/3 GK Zone 4", "Burghausen (mm)", "Burghausen (m)", "ELVONIA-Lobau (mm)", "ELVONIA-Lobau (m)"}

        Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Exclusive True limits the grid to the listed values, so no free text can be typed.
        ''' </summary>
        Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
            ' The list offered is the stored values; the grid shows each one through ConvertTo as
            ' its display text.
            Return New TypeConverter.StandardValuesCollection(pValuesToUse)
        End Function

        'ConvertFrom
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
            ' Maps a display text back to its stored value by index, using the array for the
            ' current language. E.g. in English, the index-2 text ending 'Schwechat-East (m)'
            ' returns the stored text ending 'Schwechat-Ost (m)'. A text not in the list gives an
            ' empty string.
            Dim ActRes As String = ""

            Dim TempValuesToShowStr() As String = pValuesToShowEN
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TempValuesToShowStr = pValuesToShowDE
            End If
            For I As Integer = pValuesToUse.GetLowerBound(0) To pValuesToUse.GetUpperBound(0)
                If TempValuesToShowStr(I) = CStr(value) Then
                    ActRes = pValuesToUse(I)
                    Exit For
                End If

            Next
            Return ActRes
        End Function

        'ConvertTo
        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As System.Type) As Object

            ' Maps a stored value to the display text for the current language. destinationType is
            ' not consulted, and a value not in the list gives an empty string.
            Dim ActRes As String = ""

            For I As Integer = pValuesToUse.GetLowerBound(0) To pValuesToUse.GetUpperBound(0)

                If pValuesToUse(I) = CStr(value) Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        ActRes = pValuesToShowDE(I)
                    Else
                        ActRes = pValuesToShowEN(I)
                    End If
                    Exit For
                End If

            Next
            Return ActRes
        End Function


    End Class

#End Region

#Region " ''' MODULE Properties 1 "

    ''' <summary>
    ''' Empty means no template, and executeFunction then builds a default drawing.
    ''' </summary>
    Private pDestTemplateFileName As String = ""
    ''' <summary>
    ''' convertFileName replaces the token with the current drawing's name, using text taken from an
    ''' upper-cased copy. E.g. for a drawing Plan.dwg, the default gives Plan_EXPORT.DWG in the same
    ''' folder.
    ''' </summary>
    Private pDestFilename As String = "<<DRAWINGNAME>>_EXPORT.dwg"
    Private pDestFileOverwrite As Boolean = False

    ''' <summary>
    ''' The default pair, Schwechat-West (m) to GK-M34 (m), is a supported combination and runs
    ''' transferModelspace_toGKM34 with a unit ratio of 1.
    ''' </summary>
    Private pCSCurrent As String = "ELVONIA-Schwechat-West (m)"
    Private pCSDestination As String = "GK-M34 (m)"

    ''' <summary>
    ''' Empty filters add no condition, so by default every model-space object is copied.
    ''' </summary>
    Private pSourceLayerFilter As String = ""
    Private pSourceObjecttypeFilter As String = ""
    Private pSourceBlocknameFilter As String = ""

    ''' <summary>
    ''' The '(m)' or '(mm)' marker in the chosen name drives both the unit scaling and the
    ''' destination INSUNITS.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("CS Current DWG")> _
     <Description("Current coordinate system/units." & vbNewLine & "Aktuelles Koordinatensystem/Einheiten.")> _
       <Category("Function-Details")> _
    <TypeConverter(GetType(CoordSystemsConverter))> _
    Public Property CSCurrent As String
        Get
            Return pCSCurrent
        End Get
        Set(ByVal value As String)
            pCSCurrent = value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("CS Destination DWG")> _
     <Description("Destination coordinate system/units." & vbNewLine & "Ziel-Koordinatensystem/Einheiten.")> _
       <Category("Function-Details")> _
    <TypeConverter(GetType(CoordSystemsConverter))> _
    Public Property CSDestination As String
        Get
            Return pCSDestination
        End Get
        Set(ByVal value As String)
            pCSDestination = value
        End Set
    End Property

    ''' <summary>
    ''' executeFunction upper-cases this text and turns its semicolons into commas before it enters
    ''' the selection filter.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Filter Layernames")> _
    <Description("Layernames to be used to filter objects for transformation (whildchar allowed, multiple items separeted by ;)." & vbNewLine & "Filter für Layernamen zu Objekten, die transformiert werden sollten (WildChar zulässig, Mehrfachangaben durch ; getrennt).")> _
    <Category("Function-Details")> _
    Public Property SourceLayerFilter As String
        Get
            Return pSourceLayerFilter
        End Get
        Set(ByVal value As String)
            pSourceLayerFilter = value
        End Set
    End Property

    ''' <summary>
    ''' Block names are used only when INSERT appears here as an item of its own.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Filter Objecttypes")> _
    <Description("Names of object-types to be used to filter objects for transformation, 'INSERT' is needed for filtering by blockname (whildchar allowed, multiple items separeted by ;)." & vbNewLine & "Filter für Typen von Objekten, die transformiert werden sollten, 'INSERT' muss angegeben werden, wenn nach Blocknamen gefilter werden soll (WildChar zulässig, Mehrfachangaben durch ; getrennt).")> _
    <Category("Function-Details")> _
    Public Property SourceObjecttypeFilter As String
        Get
            Return pSourceObjecttypeFilter
        End Get
        Set(ByVal value As String)
            pSourceObjecttypeFilter = value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Filter Blocknames")> _
    <Description("Names of blocks to be used to filter objects for transformation (whildchar allowed, multiple items separeted by ;)." & vbNewLine & "Filter für Blocknamen, die transformiert werden sollten (WildChar zulässig, Mehrfachangaben durch ; getrennt).")> _
    <Category("Function-Details")> _
    Public Property SourceBlocknameFilter As String
        Get
            Return pSourceBlocknameFilter
        End Get
        Set(ByVal value As String)
            pSourceBlocknameFilter = value
        End Set
    End Property

    ''' <summary>
    ''' The editor only helps pick a path; a missing file is reported when executeFunction runs.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Template for destination DWG")> _
     <Description("Filename of DWG/DWT to be used as template." & vbNewLine & "Vorlagedatei/Template zu Verwendung als Zieldatei.")> _
     <Category("Function-Details")> _
    <Editor(GetType(FileSelectTypeEditor_DWGDWT_OPEN), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property DestTemplateFileName As String
        Get
            Return pDestTemplateFileName
        End Get
        Set(ByVal value As String)
            'No Checks done here, just assignment
            pDestTemplateFileName = value
        End Set
    End Property


    ''' <summary>
    ''' The DefaultValue attribute matches the field's initial value.
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue("<<DRAWINGNAME>>_EXPORT.dwg")> _
    <DisplayName("Filename to be saved to")> _
     <Description("Filename for the destination file." & vbNewLine & "Dateiname der Zieldatei.")> _
     <Category("Function-Details")> _
    <Editor(GetType(FileSelectTypeEditor_DWG_CREATE), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property DestFilename As String
        Get
            Return pDestFilename
        End Get
        Set(ByVal value As String)
            'No Checks done here, just assignment
            pDestFilename = value
        End Set
    End Property

    ''' <summary>
    ''' When False, an existing destination file stops the run; when True, that file is deleted
    ''' before the copy starts.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("File overwrite")> _
     <Description("If the file already exists, should it be overwritten automatically?" & vbNewLine & "Definiert, ob eine beretits vorhandene Datei überschrieben werden soll.")> _
     <Category("Function-Details")> _
    <Editor(GetType(System.Drawing.Design.UITypeEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property DestFileOverwrite As Boolean
        Get
            Return pDestFileOverwrite
        End Get
        Set(ByVal value As Boolean)
            'No Checks done here, just assignment
            pDestFileOverwrite = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the name unchanged when it has no &lt;&lt;DRAWINGNAME&gt;&gt; token. Otherwise the
    ''' token is replaced by the drawing's base name and the result is placed in the drawing's
    ''' folder. When the drawing's filename does not end in .DWG, e.g. an unsaved drawing, it posts
    ''' a message of type ErrMsgType and returns an empty string, which executeFunction treats as
    ''' failure.
    ''' </summary>
    Friend Shared Function convertFileName(ByVal FileName As String, ByRef AcadDocDB As Database, ByVal ErrMsgType As MsgTypes) As String

        Dim TempFileName As String = FileName

        If TempFileName.ToUpper.Contains("<<DRAWINGNAME>>") Then
            'Replace Suffix
            If AcadDocDB.Filename.ToUpper.EndsWith(".DWG") Then
                Dim TempDir As String = My.Computer.FileSystem.GetFileInfo(AcadDocDB.Filename).DirectoryName
                Dim TempName As String = My.Computer.FileSystem.GetFileInfo(AcadDocDB.Filename).Name
                If TempName.ToUpper.EndsWith(".DWG") Then
                    ' Drops the four-character extension; e.g. 'Plan.dwg' becomes 'Plan'.
                    TempName = Left(TempName, TempName.Length - 4)

                End If

                ' The split runs on an upper-cased copy, so the text around the token comes back
                ' in capitals. Only the parts before and after the first token are used.
                Dim TempArr() As String = Split(TempFileName.ToUpper, "<<DRAWINGNAME>>")

                'Replace the <<DRAWINGNAME>> with the current DrawingName without ".DWG"
                TempFileName = My.Computer.FileSystem.CombinePath(TempDir, TempArr(0) & TempName & TempArr(1))

            Else
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Aktuelle DWG nicht gesichert, daher hat diese keinen gültige Dateinamen. Funktion abgebrochen!", Nothing, ErrMsgType)
                Else
                    MessageAdd2("Current drawing is not saved, and so has no valid filename, yet. Function cancelled!", Nothing, ErrMsgType)
                End If
                TempFileName = ""
            End If

        End If

        Return TempFileName

    End Function


    ''' <summary>
    ''' Metres per source unit: 0.001 when the source name contains '(mm)', otherwise 1. A name
    ''' without a unit marker, such as 'DHDN/3 GK Zone 4', therefore counts as metres.
    ''' </summary>
    Private Function SourceUnitsToMeterScaling() As Double
        Dim ScaleFact As Double = 1.0
        If pCSCurrent.ToUpper.Contains("(MM)") Then
            ScaleFact = 0.001
        End If
        Return ScaleFact
    End Function

    ''' <summary>
    ''' The same rule applies to the destination, and the transfer functions divide the source
    ''' factor by this one; e.g. (m) to (mm) gives 1 / 0.001 = 1000.
    ''' </summary>
    Private Function DestUnitsToMeterScaling() As Double
        Dim ScaleFact As Double = 1.0
        If pCSDestination.ToUpper.Contains("(MM)") Then
            ScaleFact = 0.001
        End If
        Return ScaleFact
    End Function


#End Region

End Class
