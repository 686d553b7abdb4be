// The namespaces that the cSource `using` lines of xcmp.cs, xcmp_config.cs, xcmp_msg_audio_filter.cs and
// xcmp_msg_dev_init_status.cs name. `device` holds the PUI names that no other file defines.
namespace XnlXcmpDevice.cSource.xnl_machine { }

namespace XnlXcmpDevice.cSource.Xnl_machine.device_implementations.xnl_device
{
    public static class device
    {
        public enum pui_id_t : byte { PUI_SWITCHES_INPUTS_ID_2 = 0xFE }
        public enum pui_volume_control_state_t : byte { PUI_VOLUME_CONTROL_IDLE = 0x00 }
        public enum pui_switch_input_2_type_t : byte { PUI_SWITCH_INPUT_2_ID_TYPE = xcmp_msg_pu_input.XCMP_MSG_PUI_TYPE_EXTERNAL_SWITCH }
    }
}
