' Error code enumeration whose only member, AllOk, is zero.
Namespace OfficeTemplateTransfer.peltato
Public Enum LLBLError
    AllOk = 0
End Enum
End Namespace
