''' <summary>
''' Builds a flat list of work sections from the shared spec detail tree. GetList skips any
''' top-level node whose Number is "project keynotes" in any letter case. For each child of the
''' remaining nodes, it takes the ID from the raw node's workSectionGUID and the label as "Number -
''' Title". Only these two levels are read.
''' </summary>
Public Class WorkSection
    Public Property ID As String
    Public Property Name As String
    Public Property Number As String

    Public Shared Function GetList() As ObjectModel.ObservableCollection(Of WorkSection)

        Dim lst As New ObjectModel.ObservableCollection(Of WorkSection)

        For Each node As NodeData_SpecDetail In SharedCode.SharedVM.MkNodeInfo_SpecDetail
            If node.Number.ToLower = "project keynotes" Then Continue For
            For Each subnode As NodeData_SpecDetail In node.SubNodes
                Dim workSectionData As NS_SpecData.WorkSection = subnode.MkRawNodeData
                lst.Add(New WorkSection With {.ID = workSectionData.workSectionGUID _
                            , .Name = subnode.Number & " - " & subnode.Title _
                            , .Number = subnode.Number})

            Next
        Next

        Return lst
    End Function

End Class
