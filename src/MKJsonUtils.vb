Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.InteropServices.JavaScript.JSType
Imports System.Windows.Controls.Primitives
Imports Newtonsoft.Json.Linq
Public Class MKJsonUtils
    Sub New()

    End Sub
    ''' <summary>
    ''' Export  MkNodeInfo_SpecDetail to a .snap file 
    ''' Snapfile is used to log the treeview expand state to create a treeview on load of 
    ''' ribbon What would have been expanded
    ''' </summary>
    Public Sub ExportSnapFile(ByVal specGUID As String)

        ' The cache folder is not created here, so a missing folder makes the writer throw. False
        ' overwrites any earlier snap for the same spec.
        Using writer As StreamWriter = New StreamWriter(ResolveInside(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Dortedex\MK3\Cache\", specGUID & ".snap"), False)

            writer.Write(Newtonsoft.Json.JsonConvert.SerializeObject(SharedVM.MkNodeInfo_SpecDetail, Newtonsoft.Json.Formatting.Indented))
            writer.Close()
        End Using

    End Sub

    Public Sub ExportSignalRMsgFile(ByVal retMsg As SignalRMsg)
        Try
            ' Each spec GUID gets its own folder. ResolveInside throws if the GUID leads outside
            ' the cache, and the Catch below then drops the message.
            Dim msgDir As String = ResolveInside(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Dortedex\MK3\Cache\Msg\", retMsg.SpecGUID)
            If Not Directory.Exists(msgDir) Then
                Directory.CreateDirectory(msgDir)
            End If
            ' Names sort by write time. Two messages in the same millisecond get the same name,
            ' and the later one overwrites the earlier.
            Using writer As StreamWriter = New StreamWriter(Path.Combine(msgDir, DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") & ".msg"), False)

                writer.Write(Newtonsoft.Json.JsonConvert.SerializeObject(retMsg, Newtonsoft.Json.Formatting.Indented))
                writer.Close()
            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Re-Expand tree when user switches between company and project specs
    ''' </summary>
    Public Sub RefreshTreeViewExpandData(ByVal specGUID As String, ByVal vm As VM_Main)
        ' A missing snap file or invalid JSON leaves the tree as it is, because every error is
        ' swallowed.
        Try
            Dim jsonString As String
            Using reader As New StreamReader(ResolveInside(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Dortedex\MK3\Cache\", specGUID & ".snap"))
                jsonString = reader.ReadToEnd()
            End Using
            ' Parse the JSON for expanded nodes only
            Dim root As JArray = JArray.Parse(jsonString)
            ' Filter the JSON to get only expanded nodes
            Dim expandedNodes As List(Of ExpandedNode) = FilterExpandedNodes(root)
            ' Nodes are matched by Number only and are only ever set to expanded. Nodes absent
            ' from the snap keep their current state.
            For Each node In vm.MkNodeInfo_SpecDetail
                For Each expandedNode As ExpandedNode In expandedNodes
                    If expandedNode.Number = node.Number Then
                        Try
                            node.IsExpanded = True
                        Catch ex As Exception

                        End Try
                        Exit For
                    End If
                Next
                If Not node.SubNodes Is Nothing Then
                    reExpandNodes(expandedNodes, node.SubNodes)
                End If
            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Parse snap file and get a list of Expanded Nodes
    ''' </summary>
    Public Function GetTreeViewExpandData(ByVal specGUID As String) As List(Of ExpandedNode)
        ' Returns Nothing, not an empty list, when the file is missing or unreadable, so callers
        ' must check for it.
        Try
            ' Read the JSON file
            Dim jsonString As String = ""
            Using reader As New StreamReader(ResolveInside(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Dortedex\MK3\Cache\", specGUID & ".snap"))
                jsonString = reader.ReadToEnd()
            End Using

            ' Parse the JSON
            Dim root As JArray = JArray.Parse(jsonString)

            ' Filter the JSON to get only expanded nodes
            Return FilterExpandedNodes(root)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves a relative name below the given folder and rejects anything outside it
    ''' </summary>
    Private Shared Function ResolveInside(ByVal baseDir As String, ByVal relative As String) As String
        ' GetFullPath resolves ".." segments before the check, so a name like "..\x" ends up
        ' outside the folder and is rejected.
        Dim root As String = Path.GetFullPath(baseDir)
        ' The trailing separator stops a sibling folder sharing the prefix, such as "Cache2", from
        ' passing the StartsWith test.
        If Not root.EndsWith(Path.DirectorySeparatorChar) Then root &= Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(Path.Combine(root, If(relative, "")))
        If Not full.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("The path is outside the cache folder.")
        End If
        Return full
    End Function

    ''' <summary>
    ''' Recursive function to expand nodes of the treeview
    ''' </summary>
    Private Sub reExpandNodes(expandedNodes As List(Of ExpandedNode), nodes As ObservableCollection(Of NodeData_SpecDetail))
        ' Every level is walked, so a matching node below a collapsed parent is still expanded.
        For Each dnode In nodes
            For Each expandedNode As ExpandedNode In expandedNodes
                If expandedNode.Number = dnode.Number Then
                    dnode.IsExpanded = True
                    Exit For
                End If
            Next
            If Not dnode.SubNodes Is Nothing Then
                reExpandNodes(expandedNodes, dnode.SubNodes)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recurssive function to get an array of nodes that are exanded.
    ''' This is used to create the treeview on load of ribbon
    ''' </summary>
    Private Function FilterExpandedNodes(nodes As JArray) As List(Of ExpandedNode)

        ' Create a list to hold the expanded nodes
        Dim expandedNodes As New List(Of ExpandedNode)

        ' Each element must be an object with IsExpanded, Number and Title. A missing IsExpanded
        ' throws, and the callers swallow the error.
        For Each node As JObject In nodes
            If node("IsExpanded").Value(Of Boolean) Then
                Dim expandedNode As New ExpandedNode With {.Number = node("Number").ToString(), .Title = node("Title").ToString}
                expandedNodes.Add(expandedNode)
                ' Children are read only under expanded nodes, so an expanded node below a
                ' collapsed parent is never returned.
                Dim subNodes As JArray = TryCast(node("SubNodes"), JArray)
                If Not subNodes Is Nothing AndAlso subNodes.HasValues Then
                    expandedNodes.AddRange(FilterExpandedNodes(subNodes))
                End If
            End If
        Next

        Return expandedNodes
    End Function

End Class
