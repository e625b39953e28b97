Imports System.IO
Imports System.Configuration
Imports System.Web.UI.HtmlControls
Imports MyDBTools

Namespace Sys.BusinessLayer.Info
    ''' <summary>The signed-in user of the current request.</summary>
    Public Class SysSessions
        Public Shared ReadOnly Property default_UserName() As String
            Get
                ' A missing session entry is Nothing, and & "" turns it into "", so this never
                ' returns Nothing.
                Return HttpContext.Current.Session("Default_UserName") & ""
            End Get
        End Property

        Public Shared ReadOnly Property default_UserNo() As String
            Get
                ' Same rule as default_UserName. The upload control turns this text into a number
                ' with Val, so "" becomes 0.
                Return HttpContext.Current.Session("Default_UserNo") & ""
            End Get
        End Property
    End Class
End Namespace

Namespace Sys.FileUploadManager
    ''' <summary>Who stores the attachments.</summary>
    Public Class FileUploadManagerData
        Public Property CreateUserName As String
        Public Property CreateUserNo As Integer
    End Class
End Namespace

Namespace Sys.FileUploadManager.DataAccessLayer.TableModel.SysTable
    ''' <summary>Files uploaded and not stored yet, by key (fimPK).</summary>
    Public Class fileDetailTemp
        Public Shared Function GetDataTable(ByVal parKey As String) As DataTable
            Return fileDetail.GetRows("fileDetailTemp", parKey)
        End Function
    End Class

    ''' <summary>The stored files, by key (fimPK).</summary>
    Public Class fileDetail
        Public Shared Function GetDataTable(ByVal parKey As String) As DataTable
            Return GetRows("fileDetail", parKey)
        End Function

        ''' <summary>
        ''' parTable goes into the SQL as is, so only fixed table names are passed here. The rows
        ''' come back ordered by fidDNo, all of them (-1), on a connection of their own, since no
        ''' connection or transaction is given.
        ''' </summary>
        Friend Shared Function GetRows(ByVal parTable As String, ByVal parKey As String) As DataTable
            Dim paraList As New DBBaseTool.ParameterCollection
            paraList.Add(DBSQLTool.GetSqlParameter("@parKey", parKey & "", SqlDbType.VarChar))
            Return ToolsFun.MsDbFun.GetDbTable("Select * From " & parTable & " Where fimPK=@parKey Order By fidDNo", Nothing, Nothing, paraList, -1)
        End Function
    End Class
End Namespace

Namespace Sys.FileUploadManager.ServerControl
    ''' <summary>A file box: a file posted with it is kept (upload folder, fileDetailTemp) under its key until Save.</summary>
    Public Class FileUploadManagerX
        Inherits CompositeControl

        ''' <summary>
        ''' Built in CreateChildControls. OnLoad calls EnsureChildControls before it reads
        ''' fileBox.UniqueID.
        ''' </summary>
        Private fileBox As HtmlInputFile

        Public Property Key() As String
            Get
                ' Kept in ViewState so the key survives postbacks; it is "" when never set.
                Return ViewState("Key") & ""
            End Get
            Set(ByVal value As String)
                ViewState("Key") = value
            End Set
        End Property

        ''' <summary>A new key for a new set of files.</summary>
        Public Sub Start()
            ' A GUID in its 36-character hyphenated form, so a new Start matches no stored or
            ' pending rows.
            Key = Guid.NewGuid().ToString()
        End Sub

        Public Sub LoadKey(ByVal parKey As String)
            Key = parKey
        End Sub

        Protected Overrides Sub CreateChildControls()
            Controls.Clear()
            fileBox = New HtmlInputFile()
            ' A fixed ID keeps the box's UniqueID the same on every request, and OnLoad needs that
            ' name to find the posted file.
            fileBox.ID = "File1"
            Controls.Add(fileBox)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            EnsureChildControls()
            ' Only a postback can carry a file. A box left empty is posted with an empty file name
            ' and is skipped as well.
            If Not Page.IsPostBack Then Exit Sub
            Dim posted As HttpPostedFile = Page.Request.Files(fileBox.UniqueID)
            If posted Is Nothing OrElse posted.FileName = "" Then Exit Sub
            ' A file posted before Start or LoadKey gets a new key. ViewState then carries it to
            ' later uploads and to Save.
            If Key = "" Then Start()

            Dim strName As String = posted.FileName
            ' Browsers may send the whole client path. Everything up to the last \ or / is
            ' dropped, so C:\docs\a.pdf becomes a.pdf. A bare name is kept whole, because
            ' LastIndexOfAny returns -1 and the substring starts at 0.
            strName = strName.Substring(strName.LastIndexOfAny("\/".ToCharArray()) + 1)
            Dim strFolder As String = VirtualPathUtility.AppendTrailingSlash(If(ConfigurationManager.AppSettings("UploadPath"), "~/Upload/"))
            ' On disk the file gets a new 32-digit GUID name with the original extension, so two
            ' uploads of a.pdf never overwrite each other. The original name is kept in fidName.
            Dim strPath As String = strFolder & Guid.NewGuid().ToString("N") & Path.GetExtension(strName)
            ' CreateDirectory does nothing when the folder exists. It runs before SaveAs so that a
            ' missing upload folder is made first.
            Directory.CreateDirectory(Page.Server.MapPath(strFolder))
            posted.SaveAs(Page.Server.MapPath(strPath))

            Dim paraList As New DBBaseTool.ParameterCollection
            paraList.Add(DBSQLTool.GetSqlParameter("@parKey", Key, SqlDbType.VarChar))
            paraList.Add(DBSQLTool.GetSqlParameter("@parName", Path.GetFileNameWithoutExtension(strName), SqlDbType.NVarChar))
            paraList.Add(DBSQLTool.GetSqlParameter("@parExtension", Path.GetExtension(strName), SqlDbType.NVarChar))
            paraList.Add(DBSQLTool.GetSqlParameter("@parPath", strPath, SqlDbType.NVarChar))
            paraList.Add(DBSQLTool.GetSqlParameter("@parSize", posted.ContentLength, SqlDbType.Int))
            paraList.Add(DBSQLTool.GetSqlParameter("@parUserName", Sys.BusinessLayer.Info.SysSessions.default_UserName, SqlDbType.NVarChar))
            paraList.Add(DBSQLTool.GetSqlParameter("@parUserNo", CInt(Val(Sys.BusinessLayer.Info.SysSessions.default_UserNo)), SqlDbType.Int))
            ' fidDNo is one more than the highest number the key has in fileDetail and
            ' fileDetailTemp together, and COALESCE gives 1 for the first file. For example, with
            ' stored rows 1 and 2 and pending row 3, the new file gets 4. The insert runs on its
            ' own connection, outside any transaction.
            DBSQLTool.GetDBExec("Insert Into fileDetailTemp (fimPK, fidDNo, fidName, fidExtension, fidPath, fidSize, CreateUserName, CreateUserNo, CreateDTime)" & _
                " Select @parKey, COALESCE(Max(T.fidDNo), 0) + 1, @parName, @parExtension, @parPath, @parSize, @parUserName, @parUserNo, CURRENT_TIMESTAMP" & _
                " From (Select fidDNo From fileDetail Where fimPK=@parKey Union All Select fidDNo From fileDetailTemp Where fimPK=@parKey) T", paraList)
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            ' A file box only posts its content from a multipart form, so the page's form is
            ' switched to it on each render.
            If Page.Form IsNot Nothing Then Page.Form.Enctype = "multipart/form-data"
        End Sub

        ''' <summary>Stores the key's uploaded files (fileDetailTemp to fileDetail) in the transaction, as created by the given user.</summary>
        Public Sub Save(ByVal parData As FileUploadManagerData, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            Dim paraList As New DBBaseTool.ParameterCollection
            paraList.Add(DBSQLTool.GetSqlParameter("@parKey", Key, SqlDbType.VarChar))
            paraList.Add(DBSQLTool.GetSqlParameter("@parUserName", parData.CreateUserName & "", SqlDbType.NVarChar))
            paraList.Add(DBSQLTool.GetSqlParameter("@parUserNo", parData.CreateUserNo, SqlDbType.Int))
            ' Pending rows are copied with their fidDNo and CreateDTime but with the creator from
            ' parData, then deleted, in one batch. With a transaction both statements belong to
            ' it; without one they run on a connection of their own.
            DBSQLTool.GetDBExec("Insert Into fileDetail (fimPK, fidDNo, fidName, fidExtension, fidPath, fidSize, CreateUserName, CreateUserNo, CreateDTime)" & _
                " Select fimPK, fidDNo, fidName, fidExtension, fidPath, fidSize, @parUserName, @parUserNo, CreateDTime From fileDetailTemp Where fimPK=@parKey" & _
                " ; Delete From fileDetailTemp Where fimPK=@parKey", paraList, If(parSqlTrans Is Nothing, Nothing, parSqlTrans.Connection), parSqlTrans)
        End Sub
    End Class

    ''' <summary>The names of the stored files (fileDetail) of the key, as a list.</summary>
    Public Class FileUploadedList
        Inherits WebControl

        Public Property Key() As String
            Get
                Return ViewState("Key") & ""
            End Get
            Set(ByVal value As String)
                ViewState("Key") = value
            End Set
        End Property

        Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
            Get
                ' The control renders as a ul element, and RenderContents fills it with one li for
                ' each stored file.
                Return HtmlTextWriterTag.Ul
            End Get
        End Property

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            If Key = "" Then Exit Sub
            ' The stored files are read again on every render. Pending files in fileDetailTemp are
            ' not listed.
            For Each row As DataRow In DataAccessLayer.TableModel.SysTable.fileDetail.GetDataTable(Key).Rows
                ' Name and extension are joined, for example report and .pdf give report.pdf, and
                ' the result is HTML-encoded before it is written.
                writer.Write("<li>" & HttpUtility.HtmlEncode(row("fidName") & row("fidExtension")) & "</li>")
            Next
        End Sub
    End Class
End Namespace
