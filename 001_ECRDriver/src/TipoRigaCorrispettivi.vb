''' <summary>
''' Defines two row kinds with explicit values 0 and 1, so their integer codes stay fixed.
''' </summary>
Public Enum TipoRigaCorrispettivi
  Standard = 0
  Ventilazione = 1
End Enum
