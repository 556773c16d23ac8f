''' <summary>
''' Holds an icon's settings together with its IconVars, loads and saves them through the ifo file,
''' and assembles the R script that BaseVRPIcon runs; subclasses supply init, defaults, ifo I/O and
''' the function-call part of the script.
''' </summary>
Public MustInherit Class BaseVRPIconData

    ''' <summary>
    ''' Assigned by subclasses; the vars property returns this same object.
    ''' </summary>
    Protected _vars As IconVars
    Protected Const NL As String = vbCrLf
    Protected Const ELEMS_TO_INSERT_NL As Integer = 10

    Public MustOverride Sub init()
    Public MustOverride Sub setDefaultValues()
    Public MustOverride Function loadFromIfo(ByVal ifoPath As String) As Boolean
    Public MustOverride Function saveToIfo(ByVal ifoPath As String, ByVal ru As RUtils) As Boolean

    '' 各アイコン固有
    Public MustOverride Function genFuncCallScript() As String

    '' generic
    Public ReadOnly Property vars() As IconVars
        Get
            Return _vars
        End Get
    End Property

    Public Overridable Function reloadFromIfo(ByVal ifoPath As String) As Boolean
        ' The base class does nothing and reports success; only subclasses that override this get
        ' a real reload in XRunAsync2.
        Return True
    End Function

    ''----------------
    '' Private
    ''----------------

    Protected Sub setBoolValue(ByRef target As Boolean, ByVal v As IFOValues)
        ' These setters read only the first item and leave target unchanged when v is Nothing,
        ' empty or unparsable, so a default assigned earlier survives.
        If v IsNot Nothing AndAlso v.count > 0 Then
            Try
                target = Boolean.Parse(v.Item(0, False))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Protected Sub setIntValue(ByRef target As Integer, ByVal v As IFOValues)
        If v IsNot Nothing AndAlso v.count > 0 Then
            Try
                target = Integer.Parse(v.Item(0, False))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Protected Sub setDoubleValue(ByRef target As Double, ByVal v As IFOValues)
        If v IsNot Nothing AndAlso v.count > 0 Then
            Try
                target = Double.Parse(v.Item(0, False))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Protected Sub setStrValue(ByRef target As String, ByVal v As IFOValues)
        If v IsNot Nothing AndAlso v.count > 0 Then
            Try
                target = v.Item(0, False).ToString()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Protected Sub setStrValues(ByRef target As List(Of String), ByVal v As IFOValues)
        If v IsNot Nothing Then
            ' The whole list is replaced; an empty v clears it, a Nothing v leaves it, and target
            ' must already be a list.
            target.Clear()
            Dim i As Integer
            For i = 0 To v.count - 1
                target.Add(v.Item(i, False).ToString())
            Next
        End If
    End Sub

    Public Overridable Function genScript(ByVal ru As RUtils) As String
        ' The body is wrapped in R's local so temporaries vanish afterwards; the input wrapping
        ' must come before the function call and the output wrapping after it.
        Dim scr As String = "local({" & NL
        scr &= ru.genInVarWrapScript(vars)
        scr &= genFuncCallScript()
        scr &= ru.genOutVarWrapScript(vars)
        scr &= "})" & NL

        Return scr
    End Function

End Class
