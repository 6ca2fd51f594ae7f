' Even/odd day flags from 0; day ordinals from 1, with LAST 5 ahead of FIFTH 6.
Namespace Classes

  <Serializable()> _
    Public Enum enumDAY_EvenOdd As Integer
    Even
    Odd
  End Enum

   <Serializable()> _
  Public Enum enumDAY_IS_TYPE As Integer
    FIRST = 1
    SECOND = 2
    THIRD = 3
    FOURTH = 4
    LAST = 5
    FIFTH = 6
  End Enum

End Namespace
