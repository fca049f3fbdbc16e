''' <summary>
''' Values run 0 to 7 in declaration order; callers depend on these numbers.
''' </summary>
Public Enum FlashUpdateType
  ' **** NOTE: Do NOT reorder! Order is important! ****
  NextFile
  ArmErasing
  ArmProgramming
  ArmFinished
  BC05Erasing
  BC05Programming
  BC05Finished
  ALLFinished
End Enum
