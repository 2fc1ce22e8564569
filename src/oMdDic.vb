' The data dictionary: the images that the simulator and the PLC exchange through the data folder.
Module oMdDic

    ' A piece of the slab: left edge, width and top, and whether it is shown.
    Public Structure utPiece
        Dim rLft As Single
        Dim rWid As Single
        Dim rTop As Single
        Dim bVis As Boolean
    End Structure

    ' The simulator's image, read back by the PLC.
    Public Structure utSim
        Dim rTabSpdMea As Single
        Dim uHead As utPiece
        Dim uBody As utPiece
        Dim uTail As utPiece
        ' Photocells 1 to 4.
        <VBFixedArray(4)> Dim bShrPho() As Boolean
        Dim rShrSpdMea As Single
        Dim rShrAngMea As Single
        Dim rShrTopY As Single
        Dim rShrBotY As Single
    End Structure

    ' The PLC image: speed references and hydraulic valve commands.
    Public Structure utPlc
        Dim rTabSpdRef As Single
        Dim rShrSpdRef As Single
        Dim bShrHcv001 As Boolean
        Dim bShrHcv002 As Boolean
        Dim bShrHcv003 As Boolean
    End Structure

End Module
