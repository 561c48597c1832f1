''' <summary>
''' Holds one global flag, ADMIN_SESSION, which starts False; module members can be used anywhere in
''' the project without qualification.
''' </summary>
Module modCurrent

    Public ADMIN_SESSION As Boolean = False

End Module
