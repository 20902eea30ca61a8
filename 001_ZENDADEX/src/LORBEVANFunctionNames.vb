' The toolbox entry numbers that some tools' FullName names (CreateFunctionNames takes the number).
Partial Module LORBEVANUtils

    Friend Enum enumGPFunctionNames
        LORBEVANAttributeIndex = 31
    End Enum

    Friend Enum GP_NameEnum
        LORBEVANFeaturesToConvexPolygons = 74
        LORBEVANFeaturesToBoundingCircles = 75
    End Enum

    Friend Enum enumLORBEVANFunctionNames
        et_gpmultiepointtopolyline = 116
    End Enum

End Module
