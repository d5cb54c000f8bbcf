' Single-precision wrappers over System.Math. Each function widens its Single argument to Double,
' calls the matching Math method, and narrows the Double result back to Single on return.
' Precision is therefore that of Single, roughly seven significant digits.
Namespace GlobalVariables


    Public Module SingleManager
        ''' <summary>
        ''' Math.PI rounded to Single is 3.14159274, slightly above the Double value 3.14159265.
        ''' Angles built from this constant drift a little from ones built from Math.PI.
        ''' </summary>
        Public singlePI As Single = Math.PI

        Public Function singleCOS(ByVal rad As Single) As Single
            Return Math.Cos(rad)
        End Function
        ''' <summary>
        ''' Takes a cosine value, not an angle in radians. Input outside -1 to 1 returns NaN rather
        ''' than throwing.
        ''' </summary>
        Public Function singleACOS(ByVal rad As Single) As Single
            Return Math.Acos(rad)
        End Function
        Public Function singleASIN(ByVal val As Single) As Single
            Return Math.Asin(val)
        End Function
        Public Function singleSIN(ByVal rad As Single) As Single
            Return Math.Sin(rad)
        End Function
        Public Function singleATAN(ByVal val As Single) As Single
            Return Math.Atan(val)
        End Function
        ''' <summary>
        ''' Natural logarithm: an input of 0 gives negative infinity and a negative input gives NaN.
        ''' </summary>
        Public Function singleLOG(ByVal val As Single) As Single
            Return Math.Log(val)
        End Function
        Public Function singlePower(ByVal Root As Single, ByVal exponant As Single) As Single
            Return Math.Pow(Root, exponant)
        End Function
        Public Function singleEXP(ByVal exponant As Single) As Single
            Return Math.Exp(exponant)
        End Function
        Public Function singleLog10(ByVal exponant As Single) As Single
            Return Math.Log10(exponant)
        End Function
    End Module

End Namespace
