''' <summary>
''' Pairs each sort field: even values sort ascending and the next odd value sorts descending.
''' </summary>
Public Enum enuSortOrder
  FileDateAsc = 0
  FileDateDesc
  LengthAsc
  LengthDesc
  NameAsc
  NameDesc
  AttribAsc
  AttribDesc
  DirAsc
  DirDesc
  MonthAsc
  MonthDesc
  DayAsc
  DayDesc
  TimeAsc
  TimeDesc
  YearAsc
  YearDesc
End Enum
