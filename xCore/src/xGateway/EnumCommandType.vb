Namespace xCore.xGateway
    Public Enum EnumCommandType
        None

        'CC
        CC_Sale
        CC_AuthOnly
        CC_Capture
        CC_PostAuth
        CC_VoidRelease
        CC_Credit
        CC_Void

        'Will cause funds to be released...
        'But more importantly, settle in the next batch, and get removed from the auth queue.
        CC_CreditVoid

        CC_Refund

        'Used for StoreCard
        CC_Save

        'Not a cleared transaction...
        CC_VoidRefund
        CC_Settle

        'Get Balance of GC.
        'NON-FINANCIAL

        CC_Balance

        Check_Sale
        Check_Credit
        Check_Void
        Check_Save


        Check_Refund
        Check_VoidRefund

        'Reports
        Report_Approved
        Report_Declined
        Report_Log

        'Get APL and All.
        Report_All

        Report_Auth

        'Get a SINGLE.
        Report_Transaction

        'Temporarily used by Report_Related.
        '(the new and improved TransactionDetails)
        Report_Transactions

        Report_Liability

        'View the Request/Response Body
        Report_RequestResponse

        Report_GiftApproved
        Report_GiftSummary
        Report_GiftDetailed

        Report_Batch
        Report_Close

        'Used by REPORT_NET to build the TOTAL
        Report_CurDay

        'Used by TBSERVER to get the previous settleDate/SettleTime
        Report_PrevDay

        Report_ThirdDay

        'Reports -> EBTW (APL)
        Report_EBTWApl

        'Used for EBT Food Stamps
        'INCLUDES Sale/Return/Credit/Balance/Voucher...

        'FS Commands
        Ebtfs_AuthOnly
        Ebtfs_Sale
        Ebtfs_Return
        Ebtfs_Credit
        Ebtfs_Balance
        Ebtfs_Voucher
        Ebtfs_Void

        'Cash-Benefits Commands
        Ebtcb_AuthOnly
        Ebtcb_Cash
        Ebtcb_Sale
        Ebtcb_Balance
        Ebtcb_Void

        'Women, Infants and Children commands
        Ebtw_AuthOnly
        Ebtw_Capture
        Ebtw_Sale
        Ebtw_Balance
        Ebtw_Voucher
        Ebtw_Void

        'A la Kount
        Fraud_Submit

        'Add Fraud check for EXISTING transaction.
        '(usually not needed, and only works for non-cleared.)
        Fraud_ReSubmit

        'Simulator Needs this.
        '-- Used by the VMT
        '-- Used by X_Simualtor

        Fraud_Adjust

        '-- Used by Mobile.

        Fraud_Save


        Gift_Issue
        Gift_Redeem
        Gift_Balance
        Gift_AddCard
        Gift_Deactivate
        Gift_Activate
        Admin_GiftAddCard

        Gift_Expire

        'Voids a winner.
        Grant_Void

        'Used Internally by Recomendations to update cache.
        Grant_Recommendation

        Trn_Signature

        'All EMV files needed.
        EMV_CAPK
        File_EMVRead
        OOS_Validate

        Report_RecentBatches

        'By AID.
        EMV_AID

        'Used by Encrypt Page.
        CC_Encrypt

        Cash_Sale

        CC_Adjust
        CC_Authenticate3D


        'Used internally by all, when pushing to DEVICE.
        Device_SendData
        Device_GetData
        Device_GetSignature
        Device_GetFormEvent
        Device_ShowWelcomeScreen
        Device_Download
        Device_GetScreenshot
        Device_GetSignatureData
        Device_ShowItems
        Device_Initialize
        Device_PromptForConfirmation


        'Deprecated
        Report_MerMCC

        ERP_UpdateStatus
        ERP_FulfillOrder
        ERP_CancelOrder 'Required for Risk

        'Settles the Authorization...
        'And, if Invoice is complete, will settle it.
        Settle_Closed

        Check_Adjust

        L3

        Xfer_Out
        Xfer_In

        Admin_BuildResponseOutgoing
        'Gets the TOTAL from the Hosts
        Report_Net

        Xfer_Void
        Xfer_Refund
        CC_Uncapture

        Report_Related

        Settle_GetUnsettledBatches
        Settle_Batch
        Report_GetUnsettledBatches

        Settle_ClearingFile
        Settle_GetUnprocessedClearingFiles
        Settle_ProcessAckFile

        CC_Lookup

        EbtOnline_Initiate
        EbtOnline_Balance
        EbtOnline_FsSale
        EbtOnline_CbSale
        EbtOnline_Refund
        EbtOnline_Void

        'This command chains 2 inquiries together -
        'the converted response is sent to the delayed transaction,
        'for delayed-response postback
        CC_SplitCapture

        Report_InProgressTransactions

        Admin_FieldEdit

        Admin_SetError

        CC_AuthClose
    End Enum
End Namespace
