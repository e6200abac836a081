Option Strict Off
Option Explicit On

Partial Public Class SearchDS
    Inherits Global.System.Data.DataSet
    
    Partial Public Class SearchRow
        Inherits Global.System.Data.DataRow
        
        Private tableSearch As SearchDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Ort() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.OrtColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Ort in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.OrtColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Abteilung() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.AbteilungColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Abteilung in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.AbteilungColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Zusatz1() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.Zusatz1Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Zusatz1 in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.Zusatz1Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Zusatz2() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.Zusatz2Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Zusatz2 in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.Zusatz2Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Zusatz3() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.Zusatz3Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Zusatz3 in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.Zusatz3Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Hersteller() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.HerstellerColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Hersteller in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.HerstellerColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Bearbeiter() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.BearbeiterColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Bearbeiter in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.BearbeiterColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Anlagentyp() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.AnlagentypColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Anlagentyp in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.AnlagentypColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Standort() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.StandortColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Standort in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.StandortColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Eigenschaften() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.EigenschaftenColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Eigenschaften in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.EigenschaftenColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Arbeitsverzeichnis() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.ArbeitsverzeichnisColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Arbeitsverzeichnis in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.ArbeitsverzeichnisColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Projektmodus() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.ProjektmodusColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Projektmodus in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.ProjektmodusColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Datum() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.DatumColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Datum in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.DatumColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Schutzart() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.SchutzartColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Schutzart in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.SchutzartColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Anschlußwerte() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.AnschlußwerteColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Anschlußwerte in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.AnschlußwerteColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Zusatz4() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.Zusatz4Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Zusatz4 in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.Zusatz4Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Zusatz5() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.Zusatz5Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Zusatz5 in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.Zusatz5Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Zusatz6() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.Zusatz6Column),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Zusatz6 in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.Zusatz6Column) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property _Hersteller_Straße() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch._Hersteller_StraßeColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Hersteller-Straße in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch._Hersteller_StraßeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property _Hersteller_Ort() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch._Hersteller_OrtColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Hersteller-Ort in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch._Hersteller_OrtColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Externe_Konfiguration() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.Externe_KonfigurationColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Externe Konfiguration in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.Externe_KonfigurationColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Partnerprojekt() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.PartnerprojektColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Partnerprojekt in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.PartnerprojektColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Baustelle() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.BaustelleColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Baustelle in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.BaustelleColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property _B_Ansprechpartner() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch._B_AnsprechpartnerColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte B-Ansprechpartner in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch._B_AnsprechpartnerColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property _B_Abteilung() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch._B_AbteilungColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte B-Abteilung in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch._B_AbteilungColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property _B_Straße() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch._B_StraßeColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte B-Straße in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch._B_StraßeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property _B_Ort() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch._B_OrtColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte B-Ort in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch._B_OrtColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Architekt() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.ArchitektColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Architekt in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.ArchitektColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property _A_Ansprechpartner() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch._A_AnsprechpartnerColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte A-Ansprechpartner in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch._A_AnsprechpartnerColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property _A_Abteilung() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch._A_AbteilungColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte A-Abteilung in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch._A_AbteilungColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property _A_Straße() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch._A_StraßeColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte A-Straße in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch._A_StraßeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property _A_Ort() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch._A_OrtColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte A-Ort in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch._A_OrtColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property Norm() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.NormColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte Norm in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.NormColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property DBlFabrikat() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.DBlFabrikatColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte DBlFabrikat in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.DBlFabrikatColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property DBlFarbe() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.DBlFarbeColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte DBlFarbe in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.DBlFarbeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property DBlAbmessungen() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.DBlAbmessungenColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte DBlAbmessungen in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.DBlAbmessungenColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property DBlAnzahl() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.DBlAnzahlColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte DBlAnzahl in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.DBlAnzahlColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "16.0.0.0")>  _
        Public Property DBlNetzform() As String
            Get
                Try 
                    Return CType(Me(Me.tableSearch.DBlNetzformColumn),String)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Der Wert für Spalte DBlNetzform in Tabelle Search ist DBNull.", e)
                End Try
            End Get
            Set
                Me(Me.tableSearch.DBlNetzformColumn) = value
            End Set
        End Property
        
    End Class
    
End Class
