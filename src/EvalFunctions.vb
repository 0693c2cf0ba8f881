''' <summary>
''' The functions a transform expression may call, handed to the evaluator by
''' AddEnvironmentFunctions. Expressions use the evaluator's own operators and math
''' functions; no function is added.
''' </summary>
Public Class EvalFunctions
End Class
