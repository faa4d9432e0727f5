// Stand-in for the ID TECH Universal SDK (IDTechSDK.dll, namespace IDTechSDK), which is not here.
// Only the types and members that IDTechDeviceAutoLoader calls; every answer comes from SimulatedReader.
// Numeric values of RETURN_CODE are this stand-in's own.
namespace IDTechSDK
{
    public enum IDT_DEVICE_Types
    {
        IDT_DEVICE_AUGUSTA_HID,
        IDT_DEVICE_AUGUSTA_KB,
        DEVICE_VP3300
    }

    public enum DEVICE_INTERFACE_Types
    {
        DEVICE_INTERFACE_USB_HID,
        DEVICE_INTERFACE_AUDIO,
        DEVICE_INTERFACE_BT
    }

    public enum RETURN_CODE
    {
        RETURN_CODE_DO_SUCCESS = 0x0000,
        RETURN_CODE_DO_GET_AUGUSTA_PRODUCT_MODE = 0x0014,
        RETURN_CODE_ERR_DISCONNECT = 0xFF01,
        RETURN_CODE_ERROR_COMMAND = 0xFF02,
        RETURN_CODE_ERROR_INVALID_PARAMETER = 0xFF03,
        RETURN_CODE_ER_MSR_MODE = 0xFF04,
        RETURN_CODE_NO_KEY = 0xFF05,
        RETURN_CODE_FIRMWARE_REFUSED = 0xFF06
    }

    public static class errorCode
    {
        public static string getErrorString(RETURN_CODE code)
        {
            switch (code)
            {
                case RETURN_CODE.RETURN_CODE_DO_SUCCESS: return "Success";
                case RETURN_CODE.RETURN_CODE_DO_GET_AUGUSTA_PRODUCT_MODE: return "Augusta interface mode reported";
                case RETURN_CODE.RETURN_CODE_ERR_DISCONNECT: return "Device not connected";
                case RETURN_CODE.RETURN_CODE_ERROR_COMMAND: return "Command not recognized by the device";
                case RETURN_CODE.RETURN_CODE_ERROR_INVALID_PARAMETER: return "Invalid data or parameter";
                case RETURN_CODE.RETURN_CODE_ER_MSR_MODE: return "MSR mode could not be set";
                case RETURN_CODE.RETURN_CODE_NO_KEY: return "No encryption key loaded";
                case RETURN_CODE.RETURN_CODE_FIRMWARE_REFUSED: return "Firmware image refused by the device";
                default: return "Unknown error";
            }
        }
    }
}
