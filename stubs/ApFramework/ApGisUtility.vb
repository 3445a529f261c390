' Stand-in for the outside utility library ApGisUtility: the shared helpers both parts call for
' messages, logging, paths and files.
Namespace ApGisUtility

    Public Class ApConfigBasic

        ''' <summary>When set, messages go to the log instead of a message box.</summary>
        Public Shared bSilent As Boolean
        Public Shared ProgDebugLevel As Integer
        Private Shared m_logFile As String = ""

        ''' <summary>The folder of the plug-in's assemblies, with a trailing separator.</summary>
        Public Shared Function getAppPath() As String
            Return IO.Path.GetDirectoryName(GetType(ApConfigBasic).Assembly.Location) & IO.Path.DirectorySeparatorChar
        End Function

        Public Shared ReadOnly Property LogFileName() As String
            Get
                Return m_logFile
            End Get
        End Property

        Public Shared ReadOnly Property LogFileOpened() As Boolean
            Get
                Return m_logFile <> ""
            End Get
        End Property

        ''' <summary>Starts a log file named prefix + date in the folder; True when it can be written.</summary>
        Public Shared Function openLogFile(ByVal prefix As String, ByVal folder As String, Optional ByVal bAppend As Boolean = True) As Boolean
            Try
                Dim created As Boolean
                makeSureDirExist(folder, created)
                m_logFile = IO.Path.Combine(folder.Replace("\"c, IO.Path.DirectorySeparatorChar), prefix & Date.Today.ToString("yyyyMMdd") & ".log")
                If Not bAppend AndAlso IO.File.Exists(m_logFile) Then IO.File.Delete(m_logFile)
                IO.File.AppendAllText(m_logFile, "")
                Return True
            Catch ex As IO.IOException
                m_logFile = ""
                Return False
            End Try
        End Function

        ''' <summary>Appends a line to the log, with the time and the seconds since startTicks if given.</summary>
        Public Shared Sub write2Log(ByVal sMsg As String, Optional ByVal bAddTime As Boolean = False, Optional ByVal startTicks As Long = -1, Optional ByVal bFlush As Boolean = True)
            If bAddTime Then sMsg &= " @" & DateTime.Now
            If startTicks > 0 Then sMsg &= " ds=" & ((DateTime.Now.Ticks - startTicks) / TimeSpan.TicksPerSecond) & "s"
            If m_logFile = "" Then
                Trace.WriteLine(sMsg)
            Else
                IO.File.AppendAllText(m_logFile, sMsg & Environment.NewLine)
            End If
        End Sub

        ''' <summary>Shows a message (or logs it when silent) and returns the button chosen.</summary>
        Public Shared Function ShowMsg(ByVal sMsg As String, Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal sTitle As String = "", Optional ByVal bAddTime As Boolean = False, Optional ByVal startTicks As Long = -1) As MsgBoxResult
            If bSilent Then
                write2Log(sMsg, bAddTime, startTicks)
                Return MsgBoxResult.Ok
            End If
            If bAddTime Then sMsg &= " @" & DateTime.Now
            Return MsgBox(sMsg, style, sTitle)
        End Function

        Public Shared Function fileExist(ByVal sFile As String) As Boolean
            Return Not String.IsNullOrEmpty(sFile) AndAlso IO.File.Exists(sFile.Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Function

        Public Shared Function dirExist(ByVal sPath As String) As Boolean
            Return Not String.IsNullOrEmpty(sPath) AndAlso IO.Directory.Exists(sPath.Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Function

        ''' <summary>Creates the folder if needed; bCreated tells whether it was created now.</summary>
        Public Shared Function makeSureDirExist(ByVal sPath As String, ByRef bCreated As Boolean) As IO.DirectoryInfo
            Dim local = sPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
            bCreated = Not IO.Directory.Exists(local)
            Return IO.Directory.CreateDirectory(local)
        End Function

        ''' <summary>The file name of a full path; the folder (with a trailing separator) goes to sPath.</summary>
        Public Shared Function getFileName(ByVal sFullName As String, ByRef sPath As String, Optional ByVal sExt As String = "", Optional ByVal sDefault As String = "") As String
            Dim cut = sFullName.LastIndexOfAny(New Char() {"\"c, "/"c})
            sPath = If(cut < 0, "", sFullName.Substring(0, cut + 1))
            Dim name = sFullName.Substring(cut + 1)
            Return If(name = "", sDefault, name)
        End Function

        Public Shared Function GetFilePath(ByVal sFullName As String) As String
            Dim path As String = ""
            getFileName(sFullName, path)
            Return path
        End Function

        ''' <summary>A dataset or file name without folder, owner prefix or extension.</summary>
        Public Shared Function GetBaseName(ByVal sName As String) As String
            Dim name = sName.Substring(sName.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
            Dim dot = name.LastIndexOf("."c)
            If dot < 0 Then Return name
            ' A short tail is a file extension; a longer one is the name after an owner prefix.
            Return If(name.Length - dot - 1 <= 4, name.Substring(0, dot), name.Substring(dot + 1))
        End Function

        ''' <summary>The names and values of an enumeration; returns their count.</summary>
        Public Shared Function EnumsGet(ByVal enumType As Type, ByRef names As String(), ByRef values As Integer()) As Integer
            names = [Enum].GetNames(enumType)
            values = [Enum].GetValues(enumType).Cast(Of Object)().Select(Function(v) CInt(v)).ToArray()
            Return names.Length
        End Function

        ''' <summary>Adds a value under a key, replacing an earlier one when asked to.</summary>
        Public Shared Sub HashtableAddValue(ByVal ht As Hashtable, ByVal key As Object, ByVal value As Object, ByVal bReplace As Boolean)
            If ht.ContainsKey(key) Then
                If bReplace Then ht(key) = value
            Else
                ht.Add(key, value)
            End If
        End Sub

    End Class

End Namespace
