' Builds, at construction, a Basico element whose RegularEB child carries the cycle and the year
' as enum integers, and stores the enrolment key; ToXML returns that element.
Imports System.Xml.Linq
Imports ExportacaoMISI.MISI

Namespace Niveis
Public Class RegularEB
    Implements INivel

    Property xml As XElement

    Property pkMatricula As Integer Implements INivel.pkMatricula

    Property pkIdent As Integer Implements INivel.pkIdent

    Public Sub New(cicloEB As CicloEB, anoEB As AnoEB, pkMatricula As Integer)
        Me.pkMatricula = pkMatricula

        ' CInt writes each enum's numeric value rather than its name.
        Me.xml = <Basico>
                    <RegularEB>
                        <CicloEB><%= CInt(cicloEB) %></CicloEB>
                        <AnoEB><%= CInt(anoEB) %></AnoEB>
                    </RegularEB>
                 </Basico>

    End Sub

    Public Function ToXML() As XElement Implements INivel.ToXML
        Return xml
    End Function


End Class

End Namespace
