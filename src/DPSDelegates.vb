' Handlers the calling program hands in; it supplies their bodies.

''' <summary>Returns the path of the next notice file for a folder type such as "P9NOT".</summary>
Public Delegate Function DPSNextFileName(ByVal FolderType As String, ByVal PayrollName As String, ByVal PR As String) As String

''' <summary>Returns the path of the next export file in Fldr for a category, reference and extension.</summary>
Public Delegate Function DPSNextFileNameA(ByVal Fldr As String, ByVal Typ As String, ByVal Ref As String, ByVal Ext As String, ByVal Suffix As String) As String

Public Delegate Sub MoveDPS(ByVal Typ As String)

Public Delegate Sub MoveDPSA(ByVal Typ As String)

''' <summary>Hands a retrieved P6 or P9 file to the tax code update.</summary>
Public Delegate Sub TaxCodesUpd(ByVal Typ As String, ByVal FileName As String, ByVal PRID As Long)

''' <summary>True when the folder of this type is ready to be written to.</summary>
Public Delegate Function ValidateFolder(ByVal FolderType As String, ByVal Caption As String) As Boolean

''' <summary>Fills the DPS sign-in, employer reference and high-water mark of one payroll.</summary>
Public Delegate Sub LoadPRDataForDPS(ByVal PRID As Integer, ByRef UserName As String, ByRef Password As String, ByRef TaxRef As String, ByRef HWM As Integer, ByVal Typ As String)
