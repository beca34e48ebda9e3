' Stand-in for the FDT registration utility's function ids (outside code that can't be had): the
' three GUI functions of the DTM, with the ids that XMLData/DtmFunctions.xml gives them.
Namespace FDTComRegUtil.FDT12

    Public Enum TFdtFunctionIds
        FDTFuncIdParameters = 1
        FDTFuncIdDiagnosis = 2
        FDTFuncIdMonitor = 3
    End Enum

End Namespace
