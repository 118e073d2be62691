''' <summary>
''' Three enums with explicit values starting at 1, so none names zero, the default value.
''' </summary>
Public Enum ZalmeniaServerDataState As Integer
    update = 2
    create = 1
End Enum
Public Enum OperationMode As Integer
    Appointments = 1
    Tasks = 2
    Contacts = 3
End Enum
Public Enum RibbonXML As Integer
    WordExcelSave = 1
    ContactSave = 2
    DefaultOutlookRibbon = 3
End Enum
