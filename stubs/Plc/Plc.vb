' Stand-in for the PLC, a device that can't be had here.
' Plc FOLDER TABSPDREF SHRSPDREF HCV001 HCV002 HCV003 writes the PLC image into FOLDER, then
' prints the simulator's image that it finds there.
Module Plc

    Function Main(ByVal asArg() As String) As Integer
        Dim umPlc As oMdDic.utPlc
        Dim umSim As New oMdDic.utSim

        If UBound(asArg) <> 5 Then
            Console.Error.WriteLine("usage: Plc FOLDER TABSPDREF SHRSPDREF HCV001 HCV002 HCV003")
            Return 2
        End If
        mmLib.init(asArg(0))
        umPlc.rTabSpdRef = Val(asArg(1))
        umPlc.rShrSpdRef = Val(asArg(2))
        umPlc.bShrHcv001 = CBool(asArg(3))
        umPlc.bShrHcv002 = CBool(asArg(4))
        umPlc.bShrHcv003 = CBool(asArg(5))
        mmLib.PutRec(mmLib.csPlcFile, umPlc)

        mmLib.GetSim(umSim)
        Console.WriteLine("Table Speed " & Str(umSim.rTabSpdMea))
        smPrintPiece("Head", umSim.uHead)
        smPrintPiece("Body", umSim.uBody)
        smPrintPiece("Tail", umSim.uTail)
        Console.WriteLine("Photocells " & umSim.bShrPho(1) & " " & umSim.bShrPho(2) & " " & umSim.bShrPho(3) & " " & umSim.bShrPho(4))
        Console.WriteLine("Shear Speed " & Str(umSim.rShrSpdMea))
        Console.WriteLine("Shear Angle " & Str(umSim.rShrAngMea))
        Console.WriteLine("Knife Top " & Str(umSim.rShrTopY))
        Console.WriteLine("Knife Bottom " & Str(umSim.rShrBotY))
        Return 0
    End Function

    Private Sub smPrintPiece(ByVal sName As String, ByVal uPiece As oMdDic.utPiece)
        Console.WriteLine(sName & " rLft " & Str(uPiece.rLft) & " rWid " & Str(uPiece.rWid) & " rTop " & Str(uPiece.rTop) & " bVis " & uPiece.bVis)
    End Sub

End Module
