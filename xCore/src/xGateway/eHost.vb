Namespace xCore.xGateway
    Public Enum eHost
        X1
        X2
        B1
        W5
        W8
        STG1
        STG_A
        E2
        W2
        W2S
        API
        DEV_API
        TST_API
        CDN
        DEV_CDN
        TST_CDN
        LB1
        None

        'NO NEW CREDIT CARD HOSTS!!!
        X1_STANDBY
        X1_GB
        B1_GB

        X1_CB
        B1_CB

        X1_L
        X1_L_STANDBY
        STG1_L
        DL
    End Enum
End Namespace
