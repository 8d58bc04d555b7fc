Namespace Rpg
''' <summary>
''' Declares no members, so it adds nothing to the Rpg namespace.
''' </summary>
Module mdlMEve

End Module
End Namespace
