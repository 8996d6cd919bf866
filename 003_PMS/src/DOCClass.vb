' Copies the documents attached to a source project into a target project and keeps their
' parent-child tree. BUILD_DOC_DEFAULT_STRUCTURE finds the top-level documents through the
' document-project relation. It creates a new object of the same class for each one, attaches it
' to the target project and copies its direct children under it. Relate_Doc_Sub_Child then walks
' each deeper level recursively. Every copy gets a fresh DOC_ID from the constructor's sequence
' and the target's project code and name, and ObjectCollection maps each source object to its
' copy.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Public Class DOCClass
    Private SmSession As ISmSession
    Private TargetProject As ISmObject
    Private SourceProject As ISmObject
    Private RefPmsId As Integer
    Private MaxNum As Integer
    Private CurIdx As Integer
    ''' <summary>
    ''' Resolved once by the constructor. Each copy of a document or child draws its DOC_ID from
    ''' this sequence through IncrementGlobal, so no copy keeps the DOC_ID of its source.
    ''' </summary>
    Private Sequence As ISmSequence
    ''' <summary>
    ''' Maps each source object to its copy. Each entry holds the new class id, the new object id
    ''' and the source object id, keyed by the source object id. The collection is filled across
    ''' calls and never cleared; a source object copied again keeps the entry of its first copy.
    ''' </summary>
    Public ObjectCollection As New Collection

    ''' <summary>
    ''' The projects are only stored here. A Nothing source project is caught later by
    ''' BUILD_DOC_DEFAULT_STRUCTURE, while the target project is read without a check when project
    ''' code and name are copied.
    ''' </summary>
    Public Sub New(ByRef _SmSession As ISmSession, ByRef _SourceProject As ISmObject, ByRef _TargetProject As ISmObject)
        SmSession = _SmSession
        SourceProject = _SourceProject
        TargetProject = _TargetProject
        ' The sequence is looked up by the name GetRealName returns for DOC_SEQUENCE. Every copy
        ' later calls IncrementGlobal on it, so this lookup has to succeed before any copy can be
        ' made.
        Sequence = SmSession.ObjectStore.Sequences.ItemByName(GetRealName(SmSession, "DOC_SEQUENCE"))
    End Sub

    ''' <summary>
    ''' Returns text only on the two early exits. When the copy runs to its end, no Return is
    ''' reached, so the caller receives Nothing. Example: a project holding document A, whose child
    ''' is B and grandchild C, gives copies A', B' and C' with B' linked under A' and C' under B'.
    ''' Only A' is attached to the target project directly.
    ''' </summary>
    Public Function BUILD_DOC_DEFAULT_STRUCTURE() As String
        Dim ResultMsg As String
        Dim mBehavior As ISmBehavior
        Dim OrgObjects As ISmObjects
        Dim TempDocObject As ISmObject
        Dim TempSrcDocObject As ISmObject
        Dim dir As System.IO.DirectoryInfo
        Dim TempClassIdDoc As Integer
        Dim TempClassIdDocFolder As Integer
        Dim BaseDocObject As ISmObject
        Dim i As Integer
        Dim FoundChildRel As Boolean
        Dim ClassId As Integer
        Dim DocObject As ISmObject
        Dim SrcProjectObject As Object
        Dim ClassDocInfo As ISmClass
        Dim clsDocFolder As ISmClass
        Dim Query As ISmQuery
        Dim SmQueryDef As ISmQueryDefinition
        Dim SmQueryResAttr As ISmQueryResultAttributes
        Dim SmQueryRoles As ISmQueryRoles
        Dim SmObjects As ISmObjects
        Dim RelSrcProject As Integer
        Dim RelTrgProject As Integer
        Dim RelationObj As ISmObject
        Dim newDoc As ISmObject
        Dim ChildrenObjects As ISmObjects
        Dim ChildrenObjectsDocFolder As ISmObjects
        Dim DocChildObj As ISmObject
        Dim UpdateDocFolderRecord As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecord
        Dim strTempDir As String
        Dim ItemOperation As ISmOperation
        Dim ChildObjectTemp As ISmObject
        Dim tempChildClass As ISmClass
        Dim ChildrenObjectTemp As ISmObjects
        Dim FoundChildObjectTemp As Boolean
        Dim RelDocTempDesk As ISmObject
        Dim DocChildObjtemp As ISmObject
        Dim CnChildDoc As Long
        Dim ReportRecord As SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord = New SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecord
        Dim SmSessionUtil As SmarTeam.Std.Interop.SmarTeam.SmUtil.ISmSessionUtil
        Dim SQ As ISmSimpleQuery
        Dim DocTargetObject As ISmObject
        Dim newDocFolder As ISmObject
        Dim tempRelClass As ISmClass
        Dim CreateReportRec As Boolean

        SmSessionUtil = SmSession.Services("SmUtil.SmSessionUtil")
        CreateReportRec = False


        ReportRecord = New SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecord
        ' Every CheckIn in this method receives this record, which carries one small-int field,
        ' CHECKININ_MODE, set to 1.
        ReportRecord.AddHeader("CHECKININ_MODE", 2, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.sm_dtSmallInt)
        ReportRecord.ValueAsSmallInt("CHECKININ_MODE") = 1

        ' A private clone of the default behavior, so turning off confirmation prompts and scripts
        ' affects only the inserts, desktop adds and links made here, not the session's default.
        mBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        mBehavior.ConfirmOperations = ConfirmOperationEnum.AnswerNo
        mBehavior.InvokeScripts = False

        SQ = SmSession.ObjectStore.NewSimpleQuery

        'Getting Document class Id
        TempClassIdDoc = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DOC_CLASS")).ClassId

        'Getting Document Folder class Id
        TempClassIdDocFolder = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DOC_FOLDER_CLASS")).ClassId

        SrcProjectObject = SourceProject
        ' Checked before any query runs. This value has the form of a message key, unlike the
        ' plain text returned when no documents are found.
        If SrcProjectObject Is Nothing Then
            Return "PAGEBUILDDOCDEFAULTSTRUCTURE.ALERTMSG2"
        End If

        Dim C As Object = New SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecord

        CreateReportRec = True


        Query = SmSession.ObjectStore.NewQuery
        SmQueryDef = Query.QueryDefinition
        SmQueryResAttr = SmQueryDef.[Select]
        SmQueryRoles = SmQueryDef.Roles
        ' The relation class found here is used twice: as role L to find the source documents, and
        ' later to attach each copy to the target project.
        RelSrcProject = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DOC_PRJ_REL")).ClassId


        ' Role S is the document class and role L the relation to the project. Only OBJECT_ID and
        ' CLASS_ID of S are selected, which is why each result is fetched again with
        ' RetrieveObject inside the loop.
        SmQueryRoles.Add(TempClassIdDoc, "S")
        SmQueryRoles.Add(RelSrcProject, "L")

        SmQueryResAttr.Add("OBJECT_ID", "S")
        SmQueryResAttr.Add("CLASS_ID", "S")

        SmObjects = SrcProjectObject.RetrieveRelatedDesktopObjects(SmQueryDef)
        ' A Nothing result is raised as an exception. An empty result returns a message before the
        ' upload folder is ever created.
        If SmObjects Is Nothing Then
            Throw New Exception("Can't retrieve object.")
        End If
        If SmObjects.Count = 0 Then
            Return ("No related desktop objects found")
        End If
        Dim UploadDir As String

        ' One folder per session. For example, home directory C:\ST and session S1 give
        ' C:\ST\WebEditor\Web\Dynamic\Download\Files\S1. The same folder receives the vault files
        ' of every level of the walk.
        UploadDir = SmSession.Config.HomeDirectory & "\WebEditor\Web\Dynamic\Download\Files\" & SmSession.SessionName
        dir = New System.IO.DirectoryInfo(UploadDir)
        If (Not dir.Exists) Then dir.Create()

        For i = 0 To SmObjects.Count - 1
            BaseDocObject = SmObjects(i)

            TempSrcDocObject = SmSession.ObjectStore.RetrieveObject(BaseDocObject.ClassId, BaseDocObject.ObjectId)

            ' The copy is a new object of the source's class. AddAllAttributes and FillDefaults
            ' run before any value is set, so the assignments below override the defaults.
            DocObject = SmSession.ObjectStore.NewObject(TempSrcDocObject.ClassId)
            DocObject.AddAllAttributes()
            DocObject.FillDefaults()

            ' Project code and name come from the target project, not from the source document.
            ' Children copied later take them from this copy, so the whole tree carries the
            ' target's values.
            DocObject.Data.Value("CN_DOC_PRJCODE") = TargetProject.Data.Value(GetRealName(SmSession, "PRJ_CODE"))
            DocObject.Data.Value("CN_DOC_PRJNAME") = TargetProject.Data.Value(GetRealName(SmSession, "PRJ_NAME"))
            DocObject.Data.Value(GetRealName(SmSession, "DOC_NAME")) = TempSrcDocObject.Data.Value(GetRealName(SmSession, "DOC_NAME"))
            ' Drawn once per copy, in depth-first order. For A with child B and grandchild C, the
            ' ids go to A', then B', then C', before the next top-level document is taken.
            DocObject.Data.ValueAsString(GetRealName(SmSession, "DOC_ID")) = Sequence.IncrementGlobal

            ' A file is handled only when the source has a FILE_NAME column with a non-empty
            ' value. Otherwise the copy is created without a file.
            If TempSrcDocObject.Data.Headers.HeaderExists("FILE_NAME") Then
                If TempSrcDocObject.Data.Value("FILE_NAME") <> "" Then
                    Dim TempClassIdFileType As Integer
                    Dim TempFileType As ISmObject
                    TempClassIdFileType = SmSession.MetaInfo.SmClassByName("File Type").ClassId
                    Dim FileDesc As String
                    ' The file type object is read only for its DESCRIPTION, which decides whether
                    ' the file is copied.
                    TempFileType = SmSession.ObjectStore.RetrieveObject(TempClassIdFileType, TempSrcDocObject.RetrieveFileType())
                    FileDesc = TempFileType.Data.ValueAsString("DESCRIPTION")
                    ' InStr returns 0 when a word is absent, so the file is copied only when the
                    ' description holds none of the seven names. A description such as CATIA Part
                    ' gives 1 for CATIA, and that copy gets no file. Case handling follows the
                    ' module's Option Compare setting.
                    If InStr(FileDesc, "CATIA") = 0 And _
                        InStr(FileDesc, "Cimatron") = 0 And _
                        InStr(FileDesc, "Inventor") = 0 And _
                        InStr(FileDesc, "MicroStation") = 0 And _
                        InStr(FileDesc, "ProE") = 0 And _
                        InStr(FileDesc, "SolidWorks") = 0 And _
                        InStr(FileDesc, "Solid Edge") = 0 Then
                        If Not dir.Exists Then dir.Create()

                        ' The vault file named by CAD_REF_FILE_NAME lands in the session folder,
                        ' and the copy's FILE_NAME and DIRECTORY then point at it. The folder is
                        ' deleted only after the outer loop, once every copy has been inserted and
                        ' checked in.
                        Call TempSrcDocObject.CopyFileFromVault(TempSrcDocObject.Data.Value("CAD_REF_FILE_NAME"), UploadDir)

                        DocObject.Data.Value("FILE_NAME") = TempSrcDocObject.Data.Value("CAD_REF_FILE_NAME")
                        DocObject.Data.Value("DIRECTORY") = dir.FullName
                        DocObject.Data.Value("FILE_TYPE") = TempSrcDocObject.Data.Value("FILE_TYPE")

                    End If
                End If
            End If

            ' Inserted before the ObjectCollection entry and the desktop add, because both use
            ' DocObject.ObjectId after the insert.
            DocObject.InsertEx(mBehavior)

            ' The key is the source object id. A document reached twice, for example as a child of
            ' two parents, is copied each time, and the entry of its first copy stays.
            If Not ObjectCollection.Contains(TempSrcDocObject.ObjectId) Then ObjectCollection.Add(New STObject(DocObject.ClassId, DocObject.ObjectId, TempSrcDocObject.ObjectId), TempSrcDocObject.ObjectId)

            ' Attaches the copy to the target project through the same relation class that was
            ' used to find the source documents.
            DocObject.AddToDesktopEx(TargetProject, RelSrcProject, mBehavior, RelationObj, newDoc)

            Dim myQuery As ISmQueryDefinition = Nothing
            Dim SrcNewDoc As ISmObject = Nothing
            SrcNewDoc = DocObject.Clone
            Dim CheckINObject As ISmObject
            ' Check-in is tried on a clone of the copy. It happens only when the class defines a
            ' CHECKIN operation and the session utility allows it on this object; otherwise the
            ' copy stays as inserted and the loop goes on.
            If Not SrcNewDoc Is Nothing Then
                ItemOperation = SmSession.MetaInfo.OperationsForClass(SrcNewDoc.ClassId, False).ItemByName("CHECKIN")
                If Not ItemOperation Is Nothing Then
                    If SmSessionUtil.OperationAllowedOnObject(SrcNewDoc, ItemOperation) Then
                        SmSessionUtil.CheckIn(SrcNewDoc, ReportRecord)
                    End If
                End If
            End If

            ' Children are read from the fully retrieved source, with no query definition. Each
            ' child is copied, linked under DocObject as the new parent, and its own subtree is
            ' then passed to Relate_Doc_Sub_Child.
            ChildrenObjects = TempSrcDocObject.RetrieveChildren(myQuery)
            If ChildrenObjects.Count > 0 Then
                For k As Integer = 0 To ChildrenObjects.Count - 1
                    DocChildObj = ChildrenObjects(k)
                    TempDocObject = SmSession.ObjectStore.RetrieveObject(DocChildObj.ClassId, DocChildObj.ObjectId)
                    Dim UpdateFILEDocFolderRecord As SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord
                    UpdateDocFolderRecord = Nothing
                    Dim NewSession As ISmSession
                    Dim sessionName As String
                    Dim UploadFILEDir As String
                    Dim tempDirFile As String

                    DocTargetObject = SmSession.ObjectStore.NewObject(TempDocObject.ClassId)
                    DocTargetObject.AddAllAttributes()
                    DocTargetObject.FillDefaults()

                    ' Taken from the new parent rather than from the target project. This gives
                    ' the same values, since the parent copied them from the target.
                    DocTargetObject.Data.Value("CN_DOC_PRJCODE") = DocObject.Data.Value("CN_DOC_PRJCODE")
                    DocTargetObject.Data.Value("CN_DOC_PRJNAME") = DocObject.Data.Value("CN_DOC_PRJNAME")
                    DocTargetObject.Data.Value(GetRealName(SmSession, "DOC_NAME")) = TempDocObject.Data.Value(GetRealName(SmSession, "DOC_NAME"))
                    DocTargetObject.Data.Value(GetRealName(SmSession, "DOC_ID")) = Sequence.IncrementGlobal

                    If TempDocObject.Data.Headers.HeaderExists("FILE_NAME") Then
                        If TempDocObject.Data.Value("FILE_NAME") <> "" Then
                            Dim TempClassIdFileType As Integer
                            Dim TempFileType As ISmObject
                            TempClassIdFileType = SmSession.MetaInfo.SmClassByName("File Type").ClassId
                            Dim FileDesc As String
                            TempFileType = SmSession.ObjectStore.RetrieveObject(TempClassIdFileType, TempDocObject.RetrieveFileType())
                            FileDesc = TempFileType.Data.ValueAsString("DESCRIPTION")
                            If InStr(FileDesc, "CATIA") = 0 And _
                                InStr(FileDesc, "Cimatron") = 0 And _
                                InStr(FileDesc, "Inventor") = 0 And _
                                InStr(FileDesc, "MicroStation") = 0 And _
                                InStr(FileDesc, "ProE") = 0 And _
                                InStr(FileDesc, "SolidWorks") = 0 And _
                                InStr(FileDesc, "Solid Edge") = 0 Then
                                If Not dir.Exists Then dir.Create()

                                Call TempDocObject.CopyFileFromVault(TempDocObject.Data.Value("CAD_REF_FILE_NAME"), UploadDir)

                                DocTargetObject.Data.Value("FILE_NAME") = TempDocObject.Data.Value("CAD_REF_FILE_NAME")
                                DocTargetObject.Data.Value("DIRECTORY") = dir.FullName
                                DocTargetObject.Data.Value("FILE_TYPE") = TempDocObject.Data.Value("FILE_TYPE")

                            End If
                        End If
                    End If

                    DocTargetObject.InsertEx(mBehavior)

                    If Not ObjectCollection.Contains(TempDocObject.ObjectId) Then ObjectCollection.Add(New STObject(DocTargetObject.ClassId, DocTargetObject.ObjectId, TempDocObject.ObjectId), TempDocObject.ObjectId)

                    ' Links the copy under the new parent, not the source parent, so the target
                    ' tree mirrors the source tree.
                    DocTargetObject.LinkToParentEx(0, DocObject, UpdateDocFolderRecord, mBehavior)

                    Dim SrcDocTargetObject As ISmObject = Nothing
                    SrcDocTargetObject = DocTargetObject.Clone
                    If Not SrcDocTargetObject Is Nothing Then
                        ItemOperation = SmSession.MetaInfo.OperationsForClass(SrcDocTargetObject.ClassId, False).ItemByName("CHECKIN")
                        If Not ItemOperation Is Nothing Then
                            If SmSessionUtil.OperationAllowedOnObject(SrcDocTargetObject, ItemOperation) Then
                                SmSessionUtil.CheckIn(SrcDocTargetObject, ReportRecord)
                            End If
                        End If
                    End If

                    ' Recursion starts from DocChildObj, the child as returned by
                    ' RetrieveChildren, with the new DocTargetObject as parent. UploadDir and dir
                    ' are passed on, so every level copies into the same folder.
                    CnChildDoc = Relate_Doc_Sub_Child(DocTargetObject, DocChildObj, UploadDir, dir)
                Next
            End If
        Next
        ' Removes the session folder together with all files copied during the walk. The early
        ' returns above never reach this line.
        If dir.Exists Then dir.Delete(True)
    End Function

    ''' <summary>
    ''' Copies each child of TempDocObject, links each copy under DocumentObject and checks it in.
    ''' It then calls itself with that copy and the source child, so the walk is depth first and
    ''' ends at a source object with no children. TempDir and dir are the caller's folder, passed
    ''' ByRef and shared by all levels; nothing here deletes it.
    ''' </summary>
    Public Function Relate_Doc_Sub_Child(ByVal DocumentObject As ISmObject, ByVal TempDocObject As ISmObject, _
        ByRef TempDir As String, ByRef dir As System.IO.DirectoryInfo) As Integer
        Dim mBehaviorDocChild As ISmBehavior
        Dim ChildrenObjects As ISmObjects
        Dim TempClassIdDocFolder As Integer
        Dim i As Integer
        Dim FoundChildRel As Boolean
        Dim DocChildObj As ISmObject
        Dim UpdateDocFolderRecord As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecord
        Dim ItemOperation As ISmOperation
        Dim mQueryDefinition As ISmQueryDefinition
        Dim newDocFolder As ISmObject
        Dim ChildrenObjectsDocFolder As ISmObjects
        Dim TempDocFolderObject As ISmObject
        Dim DocFolderNameIndex As Integer
        Dim SmObjType As ISmObjectType
        Dim SmObjects As ISmObjects
        Dim BaseDocFolderObject As Object
        Dim SmSessionUtil As SmarTeam.Std.Interop.SmarTeam.SmUtil.ISmSessionUtil
        Dim SQ As ISmSimpleQuery
        Dim DocTargetFolder As ISmObject
        Dim newDoc As ISmObject
        Dim tempRelClass As ISmClass
        Dim CreateReportRec As Boolean
        Dim CnChildDoc As Integer

        Dim ReportRecord As SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord = New SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecord

        SmSessionUtil = SmSession.Services("SmUtil.SmSessionUtil")
        CreateReportRec = False

        ' Each call, including each recursive one, builds its own report record and behavior clone
        ' with the same settings as the top method.
        ReportRecord = New SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecord
        ReportRecord.AddHeader("CHECKININ_MODE", 2, SmarTeam.Std.Interop.SmarTeam.SmRecList.SmDataTypesEnum.sm_dtSmallInt)
        ReportRecord.ValueAsSmallInt("CHECKININ_MODE") = 1

        mBehaviorDocChild = SmSession.ObjectStore.DefaultBehavior.Clone
        mBehaviorDocChild.ConfirmOperations = ConfirmOperationEnum.AnswerNo
        mBehaviorDocChild.InvokeScripts = False

        SQ = SmSession.ObjectStore.NewSimpleQuery
        BaseDocFolderObject = New SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecord
        CreateReportRec = True
        TempClassIdDocFolder = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DOC_FOLDER_CLASS")).ClassId

        mQueryDefinition = Nothing
        ' Children of the object passed in. When there are none, the loop is skipped and recursion
        ' stops at this level.
        ChildrenObjects = TempDocObject.RetrieveChildren(mQueryDefinition)
        If ChildrenObjects.Count > 0 Then
            For i = 0 To ChildrenObjects.Count - 1
                DocChildObj = ChildrenObjects(i)
                TempDocFolderObject = SmSession.ObjectStore.RetrieveObject(DocChildObj.ClassId, DocChildObj.ObjectId)

                Dim UpdateFILEDocFolderRecord As SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord
                UpdateDocFolderRecord = Nothing

                Dim NewSession As ISmSession
                Dim sessionName As String
                Dim UploadFILEDir As String
                Dim tempDirFile As String

                DocTargetFolder = SmSession.ObjectStore.NewObject(TempDocFolderObject.ClassId)
                DocTargetFolder.AddAllAttributes()
                DocTargetFolder.FillDefaults()

                ' Taken from DocumentObject, the new parent, so the target's project code and name
                ' pass down every level.
                DocTargetFolder.Data.Value("CN_DOC_PRJCODE") = DocumentObject.Data.Value("CN_DOC_PRJCODE")
                DocTargetFolder.Data.Value("CN_DOC_PRJNAME") = DocumentObject.Data.Value("CN_DOC_PRJNAME")
                DocTargetFolder.Data.Value(GetRealName(SmSession, "DOC_NAME")) = TempDocFolderObject.Data.Value(GetRealName(SmSession, "DOC_NAME"))
                DocTargetFolder.Data.Value(GetRealName(SmSession, "DOC_ID")) = Sequence.IncrementGlobal

                If TempDocFolderObject.Data.Headers.HeaderExists("FILE_NAME") Then
                    If TempDocFolderObject.Data.Value("FILE_NAME") <> "" Then
                        Dim TempClassIdFileType As Integer
                        Dim TempFileType As ISmObject
                        TempClassIdFileType = SmSession.MetaInfo.SmClassByName("File Type").ClassId
                        Dim FileDesc As String
                        TempFileType = SmSession.ObjectStore.RetrieveObject(TempClassIdFileType, TempDocFolderObject.RetrieveFileType())
                        FileDesc = TempFileType.Data.ValueAsString("DESCRIPTION")
                        If InStr(FileDesc, "CATIA") = 0 And _
                            InStr(FileDesc, "Cimatron") = 0 And _
                            InStr(FileDesc, "Inventor") = 0 And _
                            InStr(FileDesc, "MicroStation") = 0 And _
                            InStr(FileDesc, "ProE") = 0 And _
                            InStr(FileDesc, "SolidWorks") = 0 And _
                            InStr(FileDesc, "Solid Edge") = 0 Then
                            If Not dir.Exists Then dir.Create()

                            ' The file is copied into TempDir, but dir.FullName is recorded as
                            ' DIRECTORY. Both name the same folder when the call comes from
                            ' BUILD_DOC_DEFAULT_STRUCTURE, because dir was built from UploadDir.
                            Call TempDocFolderObject.CopyFileFromVault(TempDocFolderObject.Data.Value("CAD_REF_FILE_NAME"), TempDir)

                            DocTargetFolder.Data.Value("FILE_NAME") = TempDocFolderObject.Data.Value("CAD_REF_FILE_NAME")
                            DocTargetFolder.Data.Value("DIRECTORY") = dir.FullName
                            DocTargetFolder.Data.Value("FILE_TYPE") = TempDocFolderObject.Data.Value("FILE_TYPE")

                        End If
                    End If
                End If

                DocTargetFolder.InsertEx(mBehaviorDocChild)

                ' Keyed by the source object id, like the entries made in
                ' BUILD_DOC_DEFAULT_STRUCTURE, so a child already recorded at another level keeps
                ' its earlier entry.
                If Not ObjectCollection.Contains(TempDocFolderObject.ObjectId) Then ObjectCollection.Add(New STObject(DocTargetFolder.ClassId, DocTargetFolder.ObjectId, TempDocFolderObject.ObjectId), TempDocFolderObject.ObjectId)

                ' Links the new object under DocumentObject, the copy of its source parent, which
                ' keeps the shape of the source tree one level deeper.
                DocTargetFolder.LinkToParentEx(0, DocumentObject, UpdateDocFolderRecord, mBehaviorDocChild)

                Dim SrcNewDoc As ISmObject = Nothing
                SrcNewDoc = DocTargetFolder.Clone
                If Not SrcNewDoc Is Nothing Then
                    ItemOperation = SmSession.MetaInfo.OperationsForClass(SrcNewDoc.ClassId, False).ItemByName("CHECKIN")
                    If Not ItemOperation Is Nothing Then
                        If SmSessionUtil.OperationAllowedOnObject(SrcNewDoc, ItemOperation) Then
                            SmSessionUtil.CheckIn(SrcNewDoc, ReportRecord)
                        End If
                    End If
                End If

                ' Descends with the new object as parent and the source child as the next object
                ' whose children are read.
                CnChildDoc = Relate_Doc_Sub_Child(DocTargetFolder, DocChildObj, TempDir, dir)
            Next

        End If
    End Function
End Class
