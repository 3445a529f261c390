' Stand-in for the outside ID library ApUniqueIDMgr: the unique-ID generator that keeps the last ID
' of each named sequence in a table of the workspace (or of a database), and the list of IDs a
' configuration file names.
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS.Geodatabase

Namespace ApUniqueIDMgr

    ''' <summary>One configured unique ID: the field it fills and the sequence it draws from.</summary>
    Public Class UniqueID
        Public Property Name() As String = ""
        Public Property IDName() As String = ""
        Public Property FieldName() As String = ""
        Public Property IDMgr() As String = ""
        Public Property DBConn() As String = ""
        Public Property DBFactory() As String = ""
    End Class

    ''' <summary>The configured unique IDs by field name; the XML element of the list has this type's name.</summary>
    Public Class UniqueIDs
        Inherits Hashtable

        ''' <summary>Reads &lt;UniqueID Name IDName FieldName IDMgr DBConn DBFactory/&gt; children.</summary>
        Public Function LoadXMLNode(ByVal node As XmlNode) As Boolean
            For Each child As XmlNode In node.ChildNodes
                Dim e = TryCast(child, XmlElement)
                If e Is Nothing Then Continue For
                Dim id As New UniqueID() With {.Name = e.GetAttribute("Name"), .IDName = e.GetAttribute("IDName"), .FieldName = e.GetAttribute("FieldName"),
                    .IDMgr = e.GetAttribute("IDMgr"), .DBConn = e.GetAttribute("DBConn"), .DBFactory = e.GetAttribute("DBFactory")}
                If id.FieldName <> "" Then Me(id.FieldName) = id
            Next
            Return Count > 0
        End Function

        Public Function ToXMLDoc() As XmlDocument
            Dim doc As New XmlDocument()
            Dim root = doc.CreateElement(Me.GetType().Name)
            doc.AppendChild(root)
            For Each id As UniqueID In Values
                Dim e = doc.CreateElement("UniqueID")
                e.SetAttribute("Name", id.Name)
                e.SetAttribute("IDName", id.IDName)
                e.SetAttribute("FieldName", id.FieldName)
                e.SetAttribute("IDMgr", id.IDMgr)
                root.AppendChild(e)
            Next
            Return doc
        End Function

        Public Function ToXMLString() As String
            Return ToXMLDoc().OuterXml
        End Function
    End Class

    Public Interface IApUIDGen
        Function GetNextID(ByVal workspace As IWorkspace, ByVal idName As String, ByVal increment As Integer) As Integer
        Function GetUniqueID(ByVal layerName As String, ByVal featureClass As IFeatureClass, ByVal count As Integer, ByVal extra1 As String, ByVal extra2 As String) As Object
        Sub GetUniqueIDs(ByVal layerName As String, ByVal featureClass As IFeatureClass, ByVal count As Integer, ByRef ids As Double(), ByVal fieldName As String, ByVal extra1 As String, ByVal extra2 As String)
    End Interface

    ''' <summary>
    ''' The ID generator. In a workspace it keeps one row per sequence (IDNAME, LASTID) in the table
    ''' TB_UniqueID, made when missing; a key table (TB_LayerKey) may name the sequence of a layer's
    ''' field. With a database connection the same tables are kept there.
    ''' </summary>
    <ProgId("ApUniqueIDMgr.ApUIDGen")>
    Public Class ApUIDGen
        Implements IApUIDGen

        Public Property DBConnString() As String = ""
        Public Property DBFactory() As String = ""
        Public Property TB_LayerKey() As String = "LAYERKEYTABLE"
        Public Property TB_UniqueID() As String = "ApUniqueID"
        Public Property FD_IDName() As String = "IDNAME"
        Public Property FD_LastID() As String = "LASTID"
        Public Property FD_IDFLDName() As String = "IDFLDNAME"
        Public Property FD_LayerName() As String = "LAYERNAME"
        Private m_logPath As String = ""

        Public Sub OpenLogFile(ByVal prefix As String, ByVal folder As String)
            m_logPath = IO.Path.Combine(folder.Replace("\"c, IO.Path.DirectorySeparatorChar), prefix & ".log")
        End Sub

        Public Function GetConfigReport() As String
            Return "TB_UniqueID=" & TB_UniqueID & vbCrLf & "TB_LayerKey=" & TB_LayerKey & vbCrLf & "LogFile=" & m_logPath
        End Function

        ''' <summary>The sequence a layer's field draws from, as the key table names it; "" when none.</summary>
        Public Function GetIDName(ByVal keyTable As ITable, ByVal layerName As String, ByVal fieldName As String) As String
            Dim byField = fieldName <> "" AndAlso keyTable.FindField(FD_IDFLDName) >= 0
            Dim row = FindRow(keyTable, Function(r) TextOf(r, FD_LayerName).Equals(layerName, StringComparison.OrdinalIgnoreCase) AndAlso
                                                    (Not byField OrElse TextOf(r, FD_IDFLDName).Equals(fieldName, StringComparison.OrdinalIgnoreCase)))
            Return If(row Is Nothing, "", TextOf(row, FD_IDName))
        End Function

        Private Shared Function TextOf(ByVal row As IRow, ByVal field As String) As String
            Dim v = row.Value(row.Fields.FindField(field))
            Return If(TypeOf v Is String, CStr(v), If(v Is Nothing OrElse v Is DBNull.Value, "", CStr(v)))
        End Function

        Private Shared Function FindRow(ByVal table As ITable, ByVal matches As Func(Of IRow, Boolean)) As IRow
            Dim cursor = table.Search(Nothing, False)
            Dim row = cursor.NextRow()
            Do While row IsNot Nothing AndAlso Not matches(row)
                row = cursor.NextRow()
            Loop
            Return row
        End Function

        ''' <summary>Adds increment to the sequence's last ID in the workspace and returns the new last ID.</summary>
        Public Function GetNextID(ByVal workspace As IWorkspace, ByVal idName As String, ByVal increment As Integer) As Integer Implements IApUIDGen.GetNextID
            Dim ws = CType(workspace, ESRI.ArcGIS.Geodatabase.Workspace)
            Dim table = CType(ws.OpenTableOrClass(TB_UniqueID), ITable)
            If table Is Nothing Then
                Dim fields As New Fields()
                fields.AddField(New Field() With {.Name = FD_IDName, .Type = esriFieldType.esriFieldTypeString, .Length = 64})
                fields.AddField(New Field() With {.Name = FD_LastID, .Type = esriFieldType.esriFieldTypeInteger})
                table = CType(workspace, IFeatureWorkspace).CreateTable(TB_UniqueID, fields, Nothing, Nothing, "")
            End If
            Dim row = FindRow(table, Function(r) TextOf(r, FD_IDName).Equals(idName, StringComparison.OrdinalIgnoreCase))
            If row Is Nothing Then
                row = table.CreateRow()
                row.Value(table.FindField(FD_IDName)) = idName
                row.Value(table.FindField(FD_LastID)) = 0
            End If
            Dim lastIndex = table.FindField(FD_LastID)
            Dim last = If(row.Value(lastIndex) Is DBNull.Value, 0, CInt(row.Value(lastIndex))) + increment
            row.Value(lastIndex) = last
            row.Store()
            Return last
        End Function

        ''' <summary>Reserves count IDs of a layer's sequence and returns the first.</summary>
        Public Function GetUniqueID(ByVal layerName As String, ByVal featureClass As IFeatureClass, ByVal count As Integer, ByVal extra1 As String, ByVal extra2 As String) As Object Implements IApUIDGen.GetUniqueID
            Return GetNextID(CType(featureClass, IDataset).Workspace, SequenceOf(featureClass, layerName, "HYDROID"), count) - count + 1
        End Function

        ''' <summary>Reserves count IDs of a layer's sequence and hands them back in order.</summary>
        Public Sub GetUniqueIDs(ByVal layerName As String, ByVal featureClass As IFeatureClass, ByVal count As Integer, ByRef ids As Double(), ByVal fieldName As String, ByVal extra1 As String, ByVal extra2 As String) Implements IApUIDGen.GetUniqueIDs
            Dim last = GetNextID(CType(featureClass, IDataset).Workspace, SequenceOf(featureClass, layerName, fieldName), count)
            ReDim ids(count - 1)
            For i As Integer = 0 To count - 1
                ids(i) = last - count + 1 + i
            Next
        End Sub

        Private Function SequenceOf(ByVal featureClass As IFeatureClass, ByVal layerName As String, ByVal fieldName As String) As String
            Dim ws = CType(CType(featureClass, IDataset).Workspace, ESRI.ArcGIS.Geodatabase.Workspace)
            Dim keyTable = ws.OpenTableOrClass(TB_LayerKey)
            Dim name = If(keyTable Is Nothing, "", GetIDName(keyTable, ApGisUtility.ApConfigBasic.GetBaseName(CType(featureClass, IDataset).Name), fieldName))
            Return If(name = "", If(fieldName = "", "HYDROID", fieldName), name)
        End Function

        Private Function Open(ByVal connection As String, ByVal factory As String) As DbConnection
            Dim c = DbProviderFactories.GetFactory(factory).CreateConnection()
            c.ConnectionString = connection
            c.Open()
            Return c
        End Function

        Private Shared Function Scalar(ByVal c As DbConnection, ByVal sql As String, ParamArray values As Object()) As Object
            Using cmd = c.CreateCommand()
                cmd.CommandText = sql
                For i As Integer = 0 To values.Length - 1
                    Dim p = cmd.CreateParameter()
                    p.ParameterName = "@p" & i
                    p.Value = values(i)
                    cmd.Parameters.Add(p)
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>Whether the database holds the key table, and whether it has the field-name column.</summary>
        Public Function CheckLayerKeyTable(ByVal connection As String, ByVal factory As String, ByRef bCreated As Boolean, ByRef bHasKeyField As Boolean) As Boolean
            Try
                Using c = Open(connection, factory)
                    Scalar(c, "SELECT COUNT(*) FROM " & TB_LayerKey)
                    Try
                        Scalar(c, "SELECT COUNT(" & FD_IDFLDName & ") FROM " & TB_LayerKey)
                        bHasKeyField = True
                    Catch ex As DbException
                        bHasKeyField = False
                    End Try
                    Return True
                End Using
            Catch ex As DbException
                Return False
            End Try
        End Function

        Public Function GetIDName(ByVal connection As String, ByVal factory As String, ByVal layerName As String, ByVal fieldName As String) As String
            Using c = Open(connection, factory)
                Dim v = Scalar(c, "SELECT " & FD_IDName & " FROM " & TB_LayerKey & " WHERE " & FD_LayerName & " = @p0 AND " & FD_IDFLDName & " = @p1", layerName, fieldName)
                Return If(v Is Nothing OrElse v Is DBNull.Value, "", CStr(v))
            End Using
        End Function

        ''' <summary>Adds increment to a sequence's last ID in the database and returns the new last ID.</summary>
        Public Function GetNextID(ByVal idName As String, ByVal increment As Integer, ByVal connection As String, ByVal factory As String) As Integer
            Using c = Open(connection, factory)
                Dim v = Scalar(c, "SELECT " & FD_LastID & " FROM " & TB_UniqueID & " WHERE " & FD_IDName & " = @p0", idName)
                If v Is Nothing OrElse v Is DBNull.Value Then
                    Scalar(c, "INSERT INTO " & TB_UniqueID & " (" & FD_IDName & ", " & FD_LastID & ") VALUES (@p0, @p1)", idName, increment)
                    Return increment
                End If
                Dim last = CInt(v) + increment
                Scalar(c, "UPDATE " & TB_UniqueID & " SET " & FD_LastID & " = @p0 WHERE " & FD_IDName & " = @p1", last, idName)
                Return last
            End Using
        End Function
    End Class

End Namespace
