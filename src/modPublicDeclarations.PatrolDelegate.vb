''' <summary>
''' Signature for subs that take a map coordinate and an integer by reference, so a handler can
''' change both in the caller's variables.
''' </summary>
Public Delegate Sub DelegatePatrolTop(ByRef tmcPatrolDestination As modPublicDeclarations.typeMapCoordinate, ByRef intPatrolInterval_min As Integer)
