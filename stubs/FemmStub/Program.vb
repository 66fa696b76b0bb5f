''' <summary>
''' FemmStub: a stand-in for FEMM 4.2, the finite-element program 003 drives with Lua scripts,
''' which cannot be had here. It is not a finite-element solver. Started as
'''   FemmStub -lua-script=&lt;file&gt;
''' it runs the script (MoonSharp) with the FEMM calls the scripts use defined plainly: drawing
''' (mi_addnode/segment/arc/blocklabel), selection, groups and moves, materials, B-H points,
''' circuits, mi_probdef/mi_saveas/mi_analyze/mi_loadsolution/mi_setprevious, results
''' (mo_getpointvalues, mo_getcircuitproperties), openfile/write/closefile, re/im/abs and the
''' Lua 4 globals. mi_analyze solves a plain magnetic-circuit estimate of the drawn geometry
''' (see Model.vb), so the scripts write their own result files from it. Point 003's FE-program
''' path setting (FemmExePath in settings.json, FemmInterface.FemmExePath) at this program.
''' </summary>
Module Program

    Private ReadOnly Prelude As String =
        "PI = math.pi" & vbLf &
        "sqrt = math.sqrt; sin = math.sin; cos = math.cos; tan = math.tan; exp = math.exp; log = math.log" & vbLf &
        "floor = math.floor; ceil = math.ceil; min = math.min; max = math.max; atan = math.atan" & vbLf &
        "format = string.format" & vbLf &
        "function re(z) if type(z) == 'table' then return z.re end return z end" & vbLf &
        "function im(z) if type(z) == 'table' then return z.im end return 0 end" & vbLf &
        "function abs(z) if type(z) == 'table' then return sqrt(z.re * z.re + z.im * z.im) end return math.abs(z) end" & vbLf

    Private _model As New Model()
    Private _solution As Solution
    Private _loaded As Solution
    Private _docPath As String = ""
    Private _previous As Dictionary(Of String, Complex)
    Private ReadOnly _solved As New Dictionary(Of String, Dictionary(Of String, Complex))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _files As New Dictionary(Of Integer, StreamWriter)
    Private _script As Script

    Private Class QuitException
        Inherits Exception
    End Class

    Function Main(args As String()) As Integer
        Dim luaFile As String = args.Select(Function(a) a.Trim()).
            Where(Function(a) a.StartsWith("-lua-script=")).Select(Function(a) a.Substring(12).Trim(""""c)).FirstOrDefault()
        If String.IsNullOrEmpty(luaFile) OrElse Not File.Exists(luaFile) Then
            Console.Error.WriteLine("usage: FemmStub -lua-script=<file>")
            Return 2
        End If
        _script = New Script(CoreModules.Preset_Complete)
        _script.DoString(Prelude)
        Register()
        Try
            _script.DoString(File.ReadAllText(luaFile))
        Catch ex As Exception When IsQuit(ex)
        Catch ex As InterpreterException
            Console.Error.WriteLine("Lua error: " & ex.DecoratedMessage)
            Return 1
        Finally
            For Each w In _files.Values
                w.Dispose()
            Next
        End Try
        Return 0
    End Function

    Private Function IsQuit(ex As Exception) As Boolean
        While ex IsNot Nothing
            If TypeOf ex Is QuitException Then Return True
            ex = ex.InnerException
        End While
        Return False
    End Function

    Private Sub Def(name As String, f As Func(Of CallbackArguments, DynValue))
        _script.Globals(name) = New CallbackFunction(Function(ctx, a) If(f(a), DynValue.Nil))
    End Sub

    Private Function Num(a As CallbackArguments, i As Integer, Optional dflt As Double = 0) As Double
        If i >= a.Count Then Return dflt
        Dim v = a(i)
        If v.Type = DataType.Number Then Return v.Number
        Dim d As Double
        If v.Type = DataType.String AndAlso Double.TryParse(v.String, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        Return dflt
    End Function

    Private Function Str(a As CallbackArguments, i As Integer) As String
        If i >= a.Count OrElse a(i).IsNil() Then Return ""
        If a(i).Type = DataType.Number Then Return If(a(i).Number = 0, "", a(i).Number.ToString(Globalization.CultureInfo.InvariantCulture))
        Return a(i).String
    End Function

    Private Function Cx(c As Complex) As DynValue
        Dim t As New Table(_script)
        t("re") = c.Real
        t("im") = c.Imaginary
        Return DynValue.NewTable(t)
    End Function

    Private Function Need() As Solution
        If _loaded Is Nothing Then Throw New ScriptRuntimeException("no solution loaded (mi_loadsolution)")
        Return _loaded
    End Function

    Private Function Dist(r1 As Double, z1 As Double, r2 As Double, z2 As Double) As Double
        Return Math.Sqrt((r1 - r2) ^ 2 + (z1 - z2) ^ 2)
    End Function

    Private Function SegDist(s As Segment, r As Double, z As Double) As Double
        Dim dr = s.R2 - s.R1, dz = s.Z2 - s.Z1
        Dim l2 = dr * dr + dz * dz
        Dim t = If(l2 > 0, Math.Max(0, Math.Min(1, ((r - s.R1) * dr + (z - s.Z1) * dz) / l2)), 0)
        Return Dist(r, z, s.R1 + t * dr, s.Z1 + t * dz)
    End Function

    Private Sub Register()
        ' Documents and console
        Def("create", Function(a) ResetModel())
        ' mi_zoomnatural, mi_addboundprop, mi_setarcsegmentprop and mi_seteditmode do nothing in
        ' this stub, so no boundary conditions exist and moves ignore the edit mode. FEMM defines
        ' boundaries and limits moves to the selected objects of the current edit mode.
        For Each nm In {"hideconsole", "mi_zoomnatural", "mi_addboundprop", "mi_setarcsegmentprop", "mi_seteditmode"}
            Def(nm, Function(a) Nothing)
        Next
        Def("messagebox", Function(a)
                              Console.Error.WriteLine("messagebox: " & Str(a, 0))
                              Return Nothing
                          End Function)
        Def("quit", Function(a)
                        Throw New QuitException()
                    End Function)
        ' Problem, materials, circuits
        Def("mi_probdef", Function(a)
                              ' Only the frequency is kept. The units, problem type, precision,
                              ' depth and other mi_probdef arguments that FEMM uses are ignored
                              ' here.
                              _model.Frequency = Num(a, 0)
                              Return Nothing
                          End Function)
        Def("mi_saveas", Function(a)
                             _docPath = Str(a, 0)
                             Return Nothing
                         End Function)
        Def("mi_addmaterial", Function(a)
                                  ' Only the name, mu_x, H_c and conductivity are read, at
                                  ' argument positions 0, 1, 3 and 5. FEMM also uses mu_y (2), the
                                  ' source current density (4) and the lamination and wire
                                  ' arguments, which this stub ignores.
                                  _model.Materials(Str(a, 0)) = New Material With {.Name = Str(a, 0), .Mu = Num(a, 1, 1), .Hc = Num(a, 3), .Sigma = Num(a, 5)}
                                  Return Nothing
                              End Function)
        Def("mi_addbhpoint", Function(a)
                                 Dim m As Material = Nothing
                                 If _model.Materials.TryGetValue(Str(a, 0), m) Then m.BH.Add((Num(a, 1), Num(a, 2)))
                                 Return Nothing
                             End Function)
        Def("mi_addcircprop", Function(a)
                                  ' The circuit type argument, which selects series or parallel in
                                  ' FEMM, is ignored. Only the current is stored, as a real value.
                                  _model.Circuits(Str(a, 0)) = New Complex(Num(a, 1), 0)
                                  Return Nothing
                              End Function)
        Def("mi_modifycircprop", Function(a)
                                     ' Only property 1, the total current, is changed. FEMM also
                                     ' accepts 0 (the name) and 2 (the circuit type), which do
                                     ' nothing here.
                                     If CInt(Num(a, 1)) = 1 Then _model.Circuits(Str(a, 0)) = New Complex(Num(a, 2), 0)
                                     Return Nothing
                                 End Function)
        ' Drawing
        Def("mi_addnode", Function(a)
                              AddNode(Num(a, 0), Num(a, 1))
                              Return Nothing
                          End Function)
        Def("mi_addsegment", Function(a)
                                 AddNode(Num(a, 0), Num(a, 1)) : AddNode(Num(a, 2), Num(a, 3))
                                 _model.Segments.Add(New Segment With {.R1 = Num(a, 0), .Z1 = Num(a, 1), .R2 = Num(a, 2), .Z2 = Num(a, 3)})
                                 Return Nothing
                             End Function)
        Def("mi_addarc", Function(a)
                             ' Only the two end nodes are added. FEMM also adds the arc segment,
                             ' so arcs here take no part in segment selection or moves.
                             AddNode(Num(a, 0), Num(a, 1)) : AddNode(Num(a, 2), Num(a, 3))
                             Return Nothing
                         End Function)
        Def("mi_addblocklabel", Function(a)
                                    _model.Labels.Add(New Label With {.R = Num(a, 0), .Z = Num(a, 1)})
                                    Return Nothing
                                End Function)
        ' Selection
        Def("mi_selectlabel", Function(a)
                                  Dim l = _model.Labels.OrderBy(Function(x) Dist(x.R, x.Z, Num(a, 0), Num(a, 1))).FirstOrDefault()
                                  If l IsNot Nothing Then l.Selected = True
                                  Return Nothing
                              End Function)
        Def("mi_selectsegment", Function(a)
                                    Dim s = _model.Segments.OrderBy(Function(x) SegDist(x, Num(a, 0), Num(a, 1))).FirstOrDefault()
                                    If s IsNot Nothing Then s.Selected = True
                                    Return Nothing
                                End Function)
        Def("mi_selectnode", Function(a)
                                 Dim nd = _model.Nodes.OrderBy(Function(x) Dist(x.R, x.Z, Num(a, 0), Num(a, 1))).FirstOrDefault()
                                 If nd IsNot Nothing Then nd.Selected = True
                                 Return Nothing
                             End Function)
        ' Arc segments are never selected in this stub, unlike FEMM.
        Def("mi_selectarcsegment", Function(a) Nothing)
        Def("mi_selectgroup", Function(a)
                                  Dim g = CInt(Num(a, 0))
                                  For Each l In _model.Labels.Where(Function(x) x.Group = g) : l.Selected = True : Next
                                  For Each s In _model.Segments.Where(Function(x) x.Group = g) : s.Selected = True : Next
                                  For Each nd In _model.Nodes.Where(Function(x) x.Group = g) : nd.Selected = True : Next
                                  Return Nothing
                              End Function)
        Def("mi_clearselected", Function(a)
                                    For Each l In _model.Labels : l.Selected = False : Next
                                    For Each s In _model.Segments : s.Selected = False : Next
                                    For Each nd In _model.Nodes : nd.Selected = False : Next
                                    Return Nothing
                                End Function)
        Def("mi_setgroup", Function(a)
                               Dim g = CInt(Num(a, 0))
                               For Each l In _model.Labels.Where(Function(x) x.Selected) : l.Group = g : Next
                               For Each s In _model.Segments.Where(Function(x) x.Selected) : s.Group = g : Next
                               For Each nd In _model.Nodes.Where(Function(x) x.Selected) : nd.Group = g : Next
                               Return Nothing
                           End Function)
        Def("mi_setblockprop", Function(a)
                                   For Each l In _model.Labels.Where(Function(x) x.Selected)
                                       l.Material = Str(a, 0)
                                       Dim c = Str(a, 3)
                                       l.Circuit = If(c = "<None>", "", c)
                                       l.MagDir = Num(a, 4)
                                       l.Group = CInt(Num(a, 5))
                                       l.Turns = Num(a, 6)
                                   Next
                                   Return Nothing
                               End Function)
        Def("mi_movetranslate", Function(a)
                                    Dim dr = Num(a, 0), dz = Num(a, 1)
                                    For Each l In _model.Labels.Where(Function(x) x.Selected) : l.R += dr : l.Z += dz : Next
                                    For Each nd In _model.Nodes.Where(Function(x) x.Selected) : nd.R += dr : nd.Z += dz : Next
                                    For Each s In _model.Segments.Where(Function(x) x.Selected)
                                        s.R1 += dr : s.R2 += dr : s.Z1 += dz : s.Z2 += dz
                                    Next
                                    Return Nothing
                                End Function)
        ' Solving
        Def("mi_analyze", Function(a)
                              ' The .ans file written here holds only name=real-current lines, not
                              ' FEMM's solution file. A failed write is ignored.
                              _solution = _model.Analyze(_previous)
                              Dim ans = AnsPath()
                              _solved(ans) = New Dictionary(Of String, Complex)(_solution.Currents)
                              Try
                                  File.WriteAllLines(ans, _solution.Currents.Select(Function(kv) kv.Key & "=" & kv.Value.Real.ToString(Globalization.CultureInfo.InvariantCulture)))
                              Catch
                              End Try
                              Return Nothing
                          End Function)
        Def("mi_loadsolution", Function(a)
                                   ' FEMM loads the .ans file from disk, but this stub takes the
                                   ' last in-memory result. It raises an error if mi_analyze has
                                   ' not run since the last create.
                                   If _solution Is Nothing Then Throw New ScriptRuntimeException("mi_loadsolution before mi_analyze")
                                   _loaded = _solution
                                   Return Nothing
                               End Function)
        Def("mi_setprevious", Function(a)
                                  Dim st As Dictionary(Of String, Complex) = Nothing
                                  _previous = If(_solved.TryGetValue(Path.GetFullPath(Str(a, 0)), st), st, Nothing)
                                  Return Nothing
                              End Function)
        ' Results
        Def("mo_getpointvalues", Function(a)
                                     Dim sol = Need()
                                     Dim f = _model.Field(sol, Num(a, 0), Num(a, 1))
                                     Dim hr = f.Br / (Model.Mu0 * f.Mu), hz = f.Bz / (Model.Mu0 * f.Mu)
                                     ' FEMM returns 13 values: A, B1, B2, Sig, E, H1, H2, Je, Js,
                                     ' Mu1, Mu2, Pe and Ph. Here the vector potential,
                                     ' conductivity, energy density, current densities and losses
                                     ' are always 0.
                                     Return DynValue.NewTuple(DynValue.NewNumber(0), DynValue.NewNumber(f.Br), DynValue.NewNumber(f.Bz),
                                                              DynValue.NewNumber(0), DynValue.NewNumber(0), DynValue.NewNumber(hr), DynValue.NewNumber(hz),
                                                              DynValue.NewNumber(0), DynValue.NewNumber(0), DynValue.NewNumber(f.Mu), DynValue.NewNumber(f.Mu),
                                                              DynValue.NewNumber(0), DynValue.NewNumber(0))
                                 End Function)
        Def("mo_getcircuitproperties", Function(a)
                                           Dim p = _model.CircuitProps(Need(), Str(a, 0))
                                           Return DynValue.NewTuple(Cx(p.I), Cx(p.V), Cx(p.Lambda))
                                       End Function)
        ' Lua 4 file calls
        Def("openfile", Function(a)
                            Dim mode = Str(a, 1)
                            ' Any mode not starting with "a" opens the file for writing and
                            ' truncates it, including "r". Lua 4 opens "r" for reading and returns
                            ' nil on failure, where this stub throws.
                            Dim w As New StreamWriter(Str(a, 0), append:=mode.StartsWith("a"))
                            Dim id = _files.Count + 1
                            _files(id) = w
                            Dim t As New Table(_script)
                            t("__fh") = id
                            Return DynValue.NewTable(t)
                        End Function)
        Def("closefile", Function(a)
                             Dim id = FileId(a)
                             If id > 0 AndAlso _files.ContainsKey(id) Then _files(id).Dispose() : _files.Remove(id)
                             Return Nothing
                         End Function)
        Def("write", Function(a)
                         Dim id = FileId(a)
                         Dim out As TextWriter = If(id > 0 AndAlso _files.ContainsKey(id), _files(id), Console.Out)
                         For i = If(id > 0, 1, 0) To a.Count - 1
                             out.Write(If(a(i).Type = DataType.Number, a(i).Number.ToString("G14", Globalization.CultureInfo.InvariantCulture), a(i).ToPrintString()))
                         Next
                         Return Nothing
                     End Function)
    End Sub

    Private Function FileId(a As CallbackArguments) As Integer
        If a.Count > 0 AndAlso a(0).Type = DataType.Table Then Return CInt(a(0).Table.Get("__fh").CastToNumber().GetValueOrDefault())
        Return 0
    End Function

    Private Function AnsPath() As String
        Dim p = If(String.IsNullOrEmpty(_docPath), Path.Combine(Path.GetTempPath(), "femmstub.fem"), _docPath)
        Return Path.GetFullPath(Path.ChangeExtension(p, ".ans"))
    End Function

    Private Sub AddNode(r As Double, z As Double)
        If Not _model.Nodes.Any(Function(x) Math.Abs(x.R - r) < 0.000000001 AndAlso Math.Abs(x.Z - z) < 0.000000001) Then
            _model.Nodes.Add(New Node With {.R = r, .Z = z})
        End If
    End Sub

    Private Function ResetModel() As DynValue
        _model = New Model()
        _solution = Nothing
        _loaded = Nothing
        _previous = Nothing
        Return Nothing
    End Function

End Module
