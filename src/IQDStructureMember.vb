''' <summary>
''' A member of a structure (a selection or formula in a structure): it knows its structure, its
''' parent member and its child members.
''' </summary>
Friend Interface IQDStructureMember

    Property Uid() As String
    Property ParentStructure() As QDbStructure
    Property ParentMember() As IQDStructureMember
    ReadOnly Property ChildMembers() As QDcElement
    Sub ChildMembersDeep(ByVal cMembers As QDcElement)
    Function IsChild(ByVal iParent As IQDStructureMember) As Boolean
    Sub IncreasePrioForAllNonDefalutProperties()
    Function RemovePriorityEntry() As Boolean
    Function CheckMapNameChanged() As Boolean

End Interface
