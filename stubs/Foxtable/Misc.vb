' Stand-in for the host program (Foxtable): its variables, function registry, file system helpers,
' HTTP client, process starter, crypto and small objects.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports SWF = System.Windows.Forms

Namespace Foxtable

    ''' <summary>Global variables: Vars("k") and Vars.Var("k") are the same store.</summary>
    Public Class VarStore
        Private ReadOnly Store As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                Store.TryGetValue(name, v)
                Return v
            End Get
            Set(value As Object)
                Store(name) = value
            End Set
        End Property

        Public Property Var(name As String) As Object
            Get
                Return Item(name)
            End Get
            Set(value As Object)
                Item(name) = value
            End Set
        End Property
    End Class

    ''' <summary>The project's functions: a called name runs a part's method, as the project definition maps it;
    ''' every public function of the functions' part is also reachable by its own name.</summary>
    Public Class UserFunctions
        Friend ReadOnly Map As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)

        Public Function Execute(name As String, ParamArray args() As Object) As Object
            Dim m As MethodInfo = Nothing
            If name Is Nothing OrElse Not Map.TryGetValue(name, m) Then Throw New ArgumentException("函数不存在：" & name)
            Try
                Return m.Invoke(Nothing, New Object() {If(args, New Object() {})})
            Catch ex As TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Throw
            End Try
        End Function
    End Class

    ''' <summary>File helpers; RenameFile takes the new full path.</summary>
    Public Class FileSystem
        Public Sub CopyFile(source As String, target As String, Optional ByVal overwrite As Boolean = False)
            File.Copy(source, target, overwrite)
        End Sub

        Public Function FileExists(path As String) As Boolean
            Return File.Exists(path)
        End Function

        Public Sub DeleteFile(path As String)
            File.Delete(path)
        End Sub

        Public Sub DeleteFile(path As String, ui As Microsoft.VisualBasic.FileIO.UIOption, recycle As Microsoft.VisualBasic.FileIO.RecycleOption)
            ' The ui and recycle arguments are ignored in this stub: the file is always removed
            ' outright by File.Delete, with no dialog and no recycle bin.
            ' Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile, which these option types belong
            ' to, shows its dialogs and moves the file to the recycle bin when asked.
            File.Delete(path)
        End Sub

        Public Sub WriteAllText(path As String, text As String, append As Boolean)
            If append Then File.AppendAllText(path, text) Else File.WriteAllText(path, text)
        End Sub

        Public Function ReadAllText(path As String) As String
            Return File.ReadAllText(path)
        End Function

        Public Function DirectoryExists(path As String) As Boolean
            Return Directory.Exists(path)
        End Function

        Public Sub CreateDirectory(path As String)
            Directory.CreateDirectory(path)
        End Sub

        Public Sub RenameFile(path As String, newPath As String)
            ' Microsoft.VisualBasic.FileIO.FileSystem.RenameFile takes only a new file name and
            ' rejects one that contains a path. Here File.Move takes the full target path, so a
            ' target in another folder moves the file there.
            File.Move(path, newPath)
        End Sub
    End Class

    Public Class UserInfo
        Public Property Name As String = Environment.UserName
        Public Property Type As UserTypeEnum = UserTypeEnum.User
    End Class

    Public Class TimerSettings
        Public Property Pause As Boolean
    End Class

    ''' <summary>Project settings, from the project definition's Config entries.</summary>
    Public Class ProjectConfig
        Public Shared Function GetConfigValue(key As String, Optional ByVal defaultValue As String = "") As String
            Dim v = Host.Config(key)
            Return If(v, defaultValue)
        End Function
    End Class

    ''' <summary>An HTTP request: POST when Content was given, else GET. With SkipError a non-2xx answer
    ''' is returned instead of thrown; StatusCode 0 means no answer at all.</summary>
    Public Class HttpClient
        Public ReadOnly Property Url As String
        Public Property ContentType As String
        Public Property Accept As String
        Public Property Timeout As Integer = 30
        Public Property SkipError As Boolean
        Public ReadOnly Property Headers As New WebHeaderCollection
        Public Property StatusCode As Integer
        Public Property StatusDescription As String = ""
        Public Property ResponseHeaders As New WebHeaderCollection
        Private _content As String
        Private _hasContent As Boolean

        Public Sub New(url As String)
            Me.Url = url
        End Sub

        Public Property Content As String
            Get
                Return _content
            End Get
            Set(value As String)
                _content = value
                _hasContent = True
            End Set
        End Property

        Public Function GetData() As String
            StatusCode = 0
            Dim req = CType(WebRequest.Create(Url), HttpWebRequest)
            req.Method = If(_hasContent, "POST", "GET")
            ' Timeout is in seconds.
            req.Timeout = Math.Max(1, Timeout) * 1000
            If ContentType IsNot Nothing Then req.ContentType = ContentType
            If Accept IsNot Nothing Then req.Accept = Accept
            For Each k As String In Headers.Keys
                req.Headers(k) = Headers(k)
            Next
            If _hasContent Then
                Dim bytes = Encoding.UTF8.GetBytes(If(_content, ""))
                req.ContentLength = bytes.Length
                Using s = req.GetRequestStream()
                    s.Write(bytes, 0, bytes.Length)
                End Using
            End If
            Dim resp As HttpWebResponse
            Try
                resp = CType(req.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                resp = CType(ex.Response, HttpWebResponse)
                If Not SkipError Then
                    Read(resp)
                    Throw
                End If
            End Try
            Return Read(resp)
        End Function

        Private Function Read(resp As HttpWebResponse) As String
            Using resp
                StatusCode = CInt(resp.StatusCode)
                StatusDescription = resp.StatusDescription
                ResponseHeaders = resp.Headers
                Using rd As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    Return rd.ReadToEnd()
                End Using
            End Using
        End Function
    End Class

    ''' <summary>The setting FOXTABLE_REDIRECT ("https://api-seller.ozon.ru=http://127.0.0.1:5080;...", off when unset)
    ''' sends every request for a fixed outside address to another server, such as the OZON stand-in.</summary>
    Friend Class Redirect
        Implements IWebRequestCreate
        Private Shared ReadOnly Map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Shared Sub Apply(setting As String)
            Map.Clear()
            For Each pair In (setting & "").Split(";"c)
                Dim i = pair.IndexOf("="c)
                If i <= 0 Then Continue For
                Dim from = pair.Substring(0, i).Trim().TrimEnd("/"c)
                Map(from) = pair.Substring(i + 1).Trim().TrimEnd("/"c)
                WebRequest.RegisterPrefix(from, New Redirect())
            Next
        End Sub

        Public Function Create(uri As Uri) As WebRequest Implements IWebRequestCreate.Create
            Dim target As String = Nothing
            If Map.TryGetValue(uri.GetLeftPart(UriPartial.Authority), target) Then Return WebRequest.CreateDefault(New Uri(target & uri.PathAndQuery))
            Return WebRequest.CreateDefault(uri)
        End Function
    End Class

    ''' <summary>Starts a program or opens a file or address (File, then Start()).</summary>
    Public Class Process
        Inherits System.Diagnostics.Process
        Public Property File As String

        Public Shadows Function Start() As Boolean
            If File IsNot Nothing Then
                StartInfo.FileName = File
                StartInfo.UseShellExecute = True
            End If
            Syscmd.Record("Process.Start", StartInfo.FileName)
            ' False when this machine has nothing that opens it.
            Try
                Return MyBase.Start()
            Catch ex As ComponentModel.Win32Exception
                ' System.Diagnostics.Process.Start lets this Win32Exception reach the caller. This
                ' stub swallows it, so the caller gets False here and Nothing from the Shared
                ' overloads.
                Return False
            End Try
        End Function

        Public Shared Shadows Function Start(info As ProcessStartInfo) As Process
            Dim p As New Process With {.StartInfo = info}
            ' Where System.Diagnostics.Process.Start(ProcessStartInfo) would throw for a file that
            ' cannot be started, this gives Nothing, so callers must check for it.
            Return If(p.Start(), p, Nothing)
        End Function

        Public Shared Shadows Function Start(fileName As String) As Process
            Return Start(New ProcessStartInfo(fileName) With {.UseShellExecute = True})
        End Function

        Public Shared Shadows Function Start(fileName As String, arguments As String) As Process
            Return Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = True})
        End Function
    End Class

    ''' <summary>Reversible text and file encryption (AES, key from the password and salt).</summary>
    Friend Class Crypto
        Friend Shared Function Aes(password As String, salt As String) As Aes
            Dim a = System.Security.Cryptography.Aes.Create()
            Dim saltBytes As Byte()
            Using sha = SHA256.Create()
                saltBytes = sha.ComputeHash(Encoding.UTF8.GetBytes(If(salt, "")))
            End Using
            Using kdf As New Rfc2898DeriveBytes(If(password, ""), saltBytes, 1000)
                a.Key = kdf.GetBytes(32)
                a.IV = kdf.GetBytes(16)
            End Using
            Return a
        End Function

        Friend Shared Function Run(data As Byte(), t As ICryptoTransform) As Byte()
            Using t
                Return t.TransformFinalBlock(data, 0, data.Length)
            End Using
        End Function
    End Class

End Namespace
