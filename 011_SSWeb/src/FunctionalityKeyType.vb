' Defines the two functionality levels, with fixed integer values 1 and 2.
Namespace SSWeb
Public Enum FunctionalityKeyType
    Professional = 1
    Enterprise = 2
End Enum
End Namespace
