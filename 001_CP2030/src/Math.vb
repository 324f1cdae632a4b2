' Converts between SI prefix letters, decimal exponents and display format strings for the
' supported meter models, and builds quoted delimited text. Exponent turns a prefix into a factor.
' CheckFormat, CheckMultiplier and relrange map an exponent to digit layout or prefix in groups of
' three, with each model group shifted differently. Every function returns the type's default (0
' or Nothing) for a value it does not list.
Imports System.IO.File
Imports Microsoft.VisualBasic
Imports System.collections
Imports system.math

Module Math

    ''' <summary>
    ''' Matching is case sensitive, so "m" is 0.001 and "M" is 1000000. For example, "k" gives 1000.
    ''' An unlisted letter returns 0, and the result is a Single, so the small factors are only
    ''' approximate.
    ''' </summary>
    Public Function Exponent(ByVal multiplier As String) As Single
        On Error Resume Next
        Select Case multiplier
            Case "p"
                Exponent = 0.000000000001
            Case "n"
                Exponent = 0.000000001
            Case "u"
                Exponent = 0.000001
            Case "m"
                Exponent = 0.001
            Case "k"
                Exponent = 1000
            Case "M"
                Exponent = 1000000
            Case "G"
                Exponent = 1000000000.0
            Case ""
                Exponent = 1
        End Select
    End Function
    ''' <summary>
    ''' The decimal point position follows the exponent's place within its group of three. For
    ''' example, model "178" with exp -4 gives "000.0", and exp -5 gives "00.00". An unlisted model
    ''' returns Nothing.
    ''' </summary>
    Public Function CheckFormat(ByVal exp As Integer, ByVal model As String) As String

        On Error Resume Next
        Select Case model
            Case "178", "179", "278", "279", "P3", "P4"
                'CS1817,1818,2817,2818
                Select Case exp
                    Case -12, -9, -6, -3, 0, 3, 6, 9, 12
                        CheckFormat = "0.000"
                        Exit Function
                    Case -10, -7, -4, -1, 2, 5, 8, 11
                        CheckFormat = "000.0"
                        Exit Function
                    Case Else
                        CheckFormat = "00.00"
                        Exit Function
                End Select
            ' For example, exp -5 gives "000.00" and exp 3 gives "00.000". Any exponent outside
            ' both lists, including those above 4, gives "0.0000".
            Case "98", "99", "P1", "P2"
                'CS1810,1811
                Select Case exp
                    Case -11, -8, -5, -2, 1, 4
                        CheckFormat = "000.00"
                        Exit Function
                    Case -12, -9, -6, -3, 0, 3
                        CheckFormat = "00.000"
                        Exit Function
                    Case Else
                        CheckFormat = "0.0000"
                        Exit Function
                End Select
            ' The E128B groups are offset from the other models. For example, exp -3 gives
            ' "#00.00" where model "178" would give "0.000".
            Case "E128B"
                'CS1816,1819,2816,2819,2828
                Select Case exp
                    Case -16, -13, -10, -7, -4, -1, 2
                        CheckFormat = "#000.0"

                        Exit Function
                    Case -14, -11, -8, -5, -3, 0, 3
                        CheckFormat = "#00.00"
                        Exit Function
                    Case -15, -12, -9, -6, -2, 1, 4
                        CheckFormat = "#0.000"
                        Exit Function
                    Case Else
                        CheckFormat = "#000.0"
                End Select
        End Select

    End Function
    ''' <summary>
    ''' Three consecutive exponents share one prefix. E128B's groups sit one step higher than the
    ''' other models: exp -4 is "m" for E128B but "" elsewhere. An exponent outside the listed
    ''' ranges returns Nothing.
    ''' </summary>
    Public Function CheckMultiplier(ByVal exp As Integer, ByVal model As String) As String

        On Error Resume Next
        'Multiplier

        Select Case model
            Case "E128B"
                Select Case exp
                    Case -15, -14, -13
                        CheckMultiplier = "p"
                    Case -12, -11, -10
                        CheckMultiplier = "n"
                    Case -9, -8, -7
                        CheckMultiplier = "u"
                    Case -6, -5, -4
                        CheckMultiplier = "m"
                    Case -3, -2, -1
                        CheckMultiplier = ""
                    Case 0, 1, 2
                        CheckMultiplier = "k"
                    Case 3, 4, 5
                        CheckMultiplier = "M"
                End Select
            Case Else
                Select Case exp
                    Case -13, -12, -11
                        CheckMultiplier = "n"
                    Case -10, -9, -8
                        CheckMultiplier = "u"
                    Case -7, -6, -5
                        CheckMultiplier = "m"
                    Case -4, -3, -2
                        CheckMultiplier = ""
                    Case -1, 0, 1
                        CheckMultiplier = "k"
                    Case 2, 3, 4
                        CheckMultiplier = "M"
                End Select
        End Select

    End Function
    ''' <summary>
    ''' Maps an exponent to a prefix in groups of three. For example, -5 gives "u" and 1 gives "k".
    ''' Values outside -15 to 5 return Nothing.
    ''' </summary>
    Public Function relrange(ByVal exp As Integer) As String

        On Error Resume Next
        'Multiplier
        Select Case exp
            Case -15, -14, -13
                relrange = "p"
            Case -12, -11, -10
                relrange = "p"
            Case -9, -8, -7
                relrange = "n"
            Case -6, -5, -4
                relrange = "u"
            Case -3, -2, -1
                relrange = "m"
            Case 0, 1, 2
                relrange = "k"
            Case 3, 4, 5
                relrange = "M"

        End Select


    End Function

    ''' <summary>
    ''' Spaces become ";" first, then each ";" becomes a quote, sepstr and a quote, and the whole
    ''' string is wrapped. For example, "a b" with "," gives ,"a","b". Two spaces in a row give an
    ''' empty field.
    ''' </summary>
    Function SplitText(ByVal str As String, ByVal sepstr As String) As String

        On Error Resume Next
        str = Strings.Replace(str, " ", ";")
        str = Strings.Replace(str, ";", Chr(34) & sepstr & Chr(34))
        SplitText = sepstr & Chr(34) & str & Chr(34)

    End Function

End Module
