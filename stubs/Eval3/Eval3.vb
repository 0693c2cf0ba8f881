' Stands in for the Eval3 expression evaluator (namespace Eval3) that the plug-in uses to
' compute transformed payloads. Compiling and evaluating is handed to the NuGet package
' Flee 2.0.0; only the members the plug-in calls exist here.
Imports Flee.PublicTypes

Namespace Eval3

    ''' <summary>The syntax an Evaluator reads. The plug-in only asks for Vb.</summary>
    Public Enum eParserSyntax
        Vb = 1
    End Enum

    ''' <summary>
    ''' Parses expression text into an opCode. Numbers are read as Double (so "3/2" is 1.5 as
    ''' in Visual Basic), names are matched without regard to case unless asked, "&amp;" joins
    ''' text and Mod gives the remainder, and System.Math's functions (Round, Abs, Sqrt, Min, Max
    ''' and the like) and the public methods of the object given to AddEnvironmentFunctions may
    ''' be called by name.
    ''' </summary>
    Public Class Evaluator
        Private ReadOnly mCaseSensitive As Boolean
        Private mEnvironment As Object

        Public Sub New(syntax As eParserSyntax, caseSensitive As Boolean)
            mCaseSensitive = caseSensitive
        End Sub

        ''' <summary>Makes the public methods of obj callable from expressions.</summary>
        Public Sub AddEnvironmentFunctions(obj As Object)
            mEnvironment = obj
        End Sub

        ''' <summary>Compiles the expression; throws when the text is not a valid expression.</summary>
        Public Function Parse(expr As String) As opCode
            If expr Is Nothing OrElse expr.Trim = "" Then
                Throw New ArgumentException("Empty expression")
            End If
            Dim context As ExpressionContext
            If mEnvironment Is Nothing Then
                context = New ExpressionContext()
            Else
                context = New ExpressionContext(mEnvironment)
            End If
            context.Imports.AddType(GetType(Math))
            context.Imports.AddType(GetType(MathDigits))
            context.Options.CaseSensitive = mCaseSensitive
            context.Options.IntegersAsDoubles = True
            context.Options.ParseCulture = Globalization.CultureInfo.InvariantCulture
            context.ParserOptions.DecimalSeparator = "."c
            context.ParserOptions.FunctionArgumentSeparator = ","c
            context.ParserOptions.RecreateParser()
            Return New opCode(context.CompileDynamic(ToFlee(expr)))
        End Function

        ''' <summary>
        ''' Rewrites the two Visual Basic operators Flee lacks, outside string literals:
        ''' "&amp;" becomes + "" + (so both sides are joined as text; it binds like +, not
        ''' looser as in Visual Basic), and the word Mod becomes "%".
        ''' </summary>
        Private Shared Function ToFlee(expr As String) As String
            Dim sb As New Text.StringBuilder(expr.Length)
            Dim inString As Boolean = False
            Dim i As Integer = 0
            While i < expr.Length
                Dim c As Char = expr(i)
                If c = """"c Then
                    inString = Not inString
                    sb.Append(c)
                ElseIf inString Then
                    sb.Append(c)
                ElseIf c = "&"c Then
                    sb.Append(" + """" + ")
                ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c Then
                    Dim start As Integer = i
                    While i + 1 < expr.Length AndAlso (Char.IsLetterOrDigit(expr(i + 1)) OrElse expr(i + 1) = "_"c)
                        i += 1
                    End While
                    Dim word As String = expr.Substring(start, i - start + 1)
                    If String.Equals(word, "mod", StringComparison.OrdinalIgnoreCase) Then
                        sb.Append("%"c)
                    Else
                        sb.Append(word)
                    End If
                Else
                    sb.Append(c)
                End If
                i += 1
            End While
            Return sb.ToString
        End Function
    End Class

    ''' <summary>Round(value, digits) for digits read as a Double, as every number is here.</summary>
    Public NotInheritable Class MathDigits
        Public Shared Function Round(value As Double, digits As Double) As Double
            Return Math.Round(value, CInt(digits))
        End Function
    End Class

    ''' <summary>A compiled expression; reading value evaluates it.</summary>
    Public Class opCode
        Private ReadOnly mExpression As IDynamicExpression

        Friend Sub New(expression As IDynamicExpression)
            mExpression = expression
        End Sub

        Public ReadOnly Property value As Object
            Get
                Return mExpression.Evaluate()
            End Get
        End Property
    End Class

End Namespace
