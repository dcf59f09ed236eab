''' <summary>
''' Enumerates four command kinds, with AddVersion separate from Add and Update.
''' </summary>
Public Enum CommandType
  Add
  Update
  Delete
  AddVersion
End Enum
