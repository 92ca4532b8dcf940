' Decides whether a reading crosses the threshold UnitValue under one of four conditions. The two
' edge conditions also demand a change larger than the Hysteresis fraction of the current reading.
Namespace Core
  Friend Class Trigger
    Friend UnitValue As Double
    Friend Condition As TriggerCondition
    Friend Hysteresis As Double = 0.05
    Friend Function Check(ByVal LastValue As Double, ByVal CurrentValue As Double) As Boolean
      Select Case Condition
        Case TriggerCondition.SameOrHigherAlways : Return CurrentValue >= UnitValue
        ' Example: with UnitValue 5, Current 5.2 and Last 5.0, the change of 0.2 is not above
        ' 0.26, so the result is False.
        Case TriggerCondition.SameOrHigherRising : Return CurrentValue >= UnitValue AndAlso Math.Abs(LastValue - CurrentValue) > Math.Abs(CurrentValue * Hysteresis)
        Case TriggerCondition.LowerAlways : Return CurrentValue < UnitValue
        Case TriggerCondition.LowerFalling : Return CurrentValue < UnitValue AndAlso Math.Abs(LastValue - CurrentValue) > Math.Abs(CurrentValue * Hysteresis)
        Case Else : Throw New InvalidProgramException("DaFuq?! Invalid trigger condition.")
      End Select
    End Function

  End Class
End Namespace
