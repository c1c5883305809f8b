' Names two kinds of trial limit, each with a fixed numeric value.
Namespace Licensing

Friend Enum TrialLimit
  Trial_Days = 0
  Runtime_Minutes = 1
End Enum

End Namespace
