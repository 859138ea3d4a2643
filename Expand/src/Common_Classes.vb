' Parses comma-separated node range text into parallel node and submodel lists and tests node
' identifiers against them. StoreRange must run before CheckRange, because only StoreRange fills
' the private arrays that CheckRange reads. Each range entry becomes one slot, or two adjacent
' slots for a dash range. In a dash range the lower bound carries a ">=" prefix and the upper
' bound a "<=" prefix, and CheckRange relies on that pairing to read both slots together.
' UseSubmodels decides whether the submodel parts of the stored entries and the checked node must
' match.
Partial Module Common

   Public Class NodeRange
      ' Purpose - This class is used in declaring the CopyEach variable that can hold node ranges  It is also used
      '   in the specification of variables and to hold dump facet ranges
      Public UseSubmodels As Boolean = True
      Private RangeText As String
      ''' <summary>
      ''' Nodes and Submodels are parallel, so index i of each describes the same slot. A node slot
      ''' holds a plain number, "*" for any node, or a "&gt;=" or "&lt;=" bound; a submodel slot
      ''' holds an upper-cased name or "*" for any submodel.
      ''' </summary>
      Private Nodes() As String
      Private Submodels() As String

      Public ReadOnly Property TextRange() As String
         Get
            Return RangeText
         End Get
      End Property


      Public Sub StoreRange(ByVal Range As String)
         RangeText = Range
         ' A blank range stores a single wildcard slot, so CheckRange then accepts every node.
         If Range.Trim = "" Then
            ReDim Submodels(0)
            Submodels(0) = "*"
            ReDim Nodes(0)
            Nodes(0) = "*"
         Else
            Dim NoEntries As Integer
            Dim rangearray() As String = ParseString(Range, ",", NoEntries)
            ' Each entry fills at most two slots, so this size cannot overflow; the arrays are
            ' trimmed to the used count at the end.
            ReDim Submodels(NoEntries * 2)
            ReDim Nodes(NoEntries * 2)
            Dim ii As Integer, mm As Byte, nn As Byte
            Dim sm As String
            Dim jj As Integer = 0
            For ii = 0 To NoEntries - 1
               ' Example: "A.10-20, 5" stores Submodels A, A, * and Nodes >=10, <=20, 5.
               If Not rangearray(ii).IndexOf("-") = -1 Then
                  nn = 2
                  sm = rangearray(ii).Substring(0, rangearray(ii).IndexOf("-"))
               Else
                  nn = 1
                  sm = rangearray(ii)
               End If
               For mm = 1 To nn
                  If mm = 2 Then
                     ' The upper half reuses the lower half's submodel, so any submodel written
                     ' after the dash is dropped.
                     sm = rangearray(ii).Substring(rangearray(ii).IndexOf("-") + 1)
                  End If
                  If IsNumeric(sm) Then   ' This is a numeric entry with no submodel
                     If mm = 1 Then Submodels(jj) = "*" Else Submodels(jj) = Submodels(jj - 1)
                     If nn = 1 Then
                        Nodes(jj) = sm
                     ElseIf mm = 1 Then
                        Nodes(jj) = ">=" & sm
                     ElseIf mm = 2 Then
                        Nodes(jj) = "<=" & sm
                     End If
                     jj = jj + 1
                  ElseIf Not rangearray(ii).IndexOf(".") = -1 Then
                     If mm = 1 Then Submodels(jj) = sm.Substring(0, sm.IndexOf(".")).ToUpper Else Submodels(jj) = Submodels(jj - 1)
                     sm = sm.Substring(sm.IndexOf(".") + 1)
                     If Not IsNumeric(sm) And Not sm = "*" Then
                        MsgBox("Illegal value entered for NodeRange: " & Range)
                        RangeText = "Error"
                        ' On a bad node part, RangeText becomes "Error" and both arrays are
                        ' emptied.
                        ReDim Nodes(-1)
                        ReDim Submodels(-1)
                        Exit Sub
                     End If
                     If nn = 1 Then
                        Nodes(jj) = sm
                     ElseIf mm = 1 Then
                        Nodes(jj) = ">=" & sm
                     ElseIf mm = 2 Then
                        Nodes(jj) = "<=" & sm
                     End If
                     jj = jj + 1
                  End If

               Next mm
            Next ii
            ReDim Preserve Nodes(jj - 1)
            ReDim Preserve Submodels(jj - 1)
         End If
      End Sub

      Public Function CheckRange(ByVal CheckNode As String) As Boolean
         Dim lngCheckNode As Long
         Dim EvalSubModel As String
         Dim ii As Integer

         ' When submodels are in use, a non-numeric node without a dot fails. A numeric node gets
         ' submodel "*", which matches every stored submodel.
         If UseSubmodels And Not IsNumeric(CheckNode) Then
            If CheckNode.IndexOf(".") = -1 Then
               GoTo ReturnFalse
            Else
               EvalSubModel = CheckNode.Substring(0, CheckNode.IndexOf("."))
            End If
         Else
            EvalSubModel = "*"
         End If
         If IsNumeric(CheckNode) Then
            lngCheckNode = CInt(CheckNode)
         ElseIf Not CheckNode.IndexOf(".") = -1 Then
            lngCheckNode = CInt(CheckNode.Substring(CheckNode.IndexOf(".") + 1))
         Else
            GoTo ReturnFalse
         End If
         For ii = 0 To UBound(Nodes)
            If UseSubmodels Then
               If EvalSubModel = "*" Or _
               EvalSubModel.ToUpper = Submodels(ii).ToUpper Or Submodels(ii) = "*" Then    '   the current submodel matches the one here
                  ' A ">=" slot is always followed by its "<=" partner, so both bounds are read
                  ' here, and on a miss ii skips the partner. Example: with range "A.10-20",
                  ' "A.15" passes 15 >= 10 and 15 <= 20 and returns True, while "A.25" moves on to
                  ' the next slot.
                  If Nodes(ii).StartsWith(">=") Then
                     If lngCheckNode >= CInt(Nodes(ii).Substring(2)) And _
                        lngCheckNode <= CInt(Nodes(ii + 1).Substring(2)) Then
                        Return True
                     Else
                        ii = ii + 1
                     End If
                  ElseIf Nodes(ii) = "*" Then
                     Return True
                  ElseIf lngCheckNode = CInt(Nodes(ii)) Then
                     Return True
                  End If
               End If
            Else    '   the node ranges are only dependent on node and are independent of submodels
               If Nodes(ii).StartsWith(">=") Then
                  If lngCheckNode >= CInt(Nodes(ii).Substring(2)) And _
                     lngCheckNode <= CInt(Nodes(ii + 1).Substring(2)) Then
                     Return True
                  Else
                     ii = ii + 1
                  End If
               ElseIf Nodes(ii) = "*" Then
                  Return True
               ElseIf lngCheckNode = CInt(Nodes(ii)) Then
                  Return True
               End If
            End If
         Next ii
ReturnFalse:
         Return False
      End Function
   End Class

End Module
