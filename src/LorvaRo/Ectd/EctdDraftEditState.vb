Namespace Ectd
    ''' <summary>
    ''' <see cref="EctdAuthoringSequence"/> + <see cref="EctdAuthoringLeaf"/> +
    ''' <see cref="EctdEuModule1DraftRow"/> 3層 を保持する編集状態。
    ''' </summary>
    Friend NotInheritable Class EctdDraftEditState
        Friend ProjectFolder As String
        Friend Sequence As EctdAuthoringSequence
        Friend Leaves As New List(Of EctdAuthoringLeaf)()
        ''' <summary>
        ''' Optional regional data stays Nothing until assigned, while Leaves starts as an empty
        ''' list.
        ''' </summary>
        Friend Regional As EctdEuModule1DraftRow
    End Class
End Namespace
