/*
 * Defines the value sets shared by the XNL link and the XCMP message code: link and handshake
 * states, result codes, and byte values for mic, version, volume, button and signal fields. Every
 * member has an explicit value, so casting a received byte to one of these types keeps its number.
 * A byte with no named member still casts, but it matches no case.
 */
namespace XnlXcmpDevice
{
    /* ======================= Xcmp msg and Device API data structures ======================= */

    /* PTT Control Selection */
    public enum mic_state_t
    {
        MIC_DISABLED = 0x00,
        MIC_ENABLED = 0x01,
        MIC_UNMUTED = 0x02,
        MIC_MUTED = 0x03,
        MIC_NOISE_SUPPRESSED = 0x04,
        MIC_ENABLED_SEL = 0x11,
        MIC_INVALID = 0xFF
    }

    /// <summary>
    /// All members fit in four bits, with 0x0F as the largest value, marking invalid;
    /// multi_mic_selector_t stays in the same range.
    /// </summary>
    public enum mic_type_bitfield_t
    {
        MIC_INTERNAL = 0x00,
        MIC_EXTERNAL = 0x01,
        MIC_AUX = 0x02,
        MIC_OPTION_BOARD = 0x03,
        MIC_TYPE_INVALID = 0x0F
    }

    public enum multi_mic_selector_t
    {
        MULTI_MIC_PRIMARY = 0x00,
        MULTI_MIC_1 = 0x01,
        MULTI_MIC_2 = 0x02,
        MULTI_MIC_3 = 0x03,
        MULTI_MIC_4 = 0x04,
        MULTI_MIC_INVALID = 0xf
    }

    /// <summary>
    /// FAILURE is zero here and in success_failure_t, so a default or zero-initialised result reads
    /// as failure.
    /// </summary>
    public enum xnl_return_value_t
    {
        XNL_FAILURE = 0x00,
        XNL_SUCCESS = 0x01,
        XNL_UNUSUAL_REQ = 0x02
    }

    public enum success_failure_t
    {
        FAILURE = 0x00,
        SUCCESS = 0x01
    }

    public enum xcmp_return_value_t
    {
        XCMP_FAILURE = 0x00,
        XCMP_SUCCESS = 0x01,
        XCMP_UNSUPPORTED_REQ = 0x02
    }

    public enum xcmp_states_t
    {
        XCMP_POWERUP = 0X00,
        WAITING_FOR_XCMP_DEVINIT = 0X01,
        WAITING_FOR_XCMP_DEVINIT_DONE = 0X02,
        XCMP_IDLE = 0X03,
    }



    /// <summary>
    /// The data senders return FAILURE unless the state is XCMP_OVER_XNL_MESSAGING, so no XCMP data
    /// is sent before this state is reached.
    /// </summary>
    public enum xnl_states_t
    {
        WAITING_FOR_MASTER_STATUS_BRDCST_MSG = 0x00,
        WAITING_FOR_DEVICE_KEY_REPLY_MSG = 0x01,
        WAITING_FOR_DEVICE_CONN_REPLY_MSG = 0x02,
        XCMP_OVER_XNL_MESSAGING = 0x03,
        FATAL_ERROR = 0x04
    }

    public enum device_state_t
    {
        WAITING_FOR_XNL_OPCODE_LO = 0x00,
        WAITING_FOR_XNL_OPCODE_HI = 0x01,
        WAITING_FOR_XNL_ADDRESSES = 0x02,
        WAITING_FOR_XNL_PAYLOAD_SIZE_LO = 0x03,
        WAITING_FOR_XNL_PAYLOAD_SIZE_HI = 0x04,
        WAITING_FOR_XNL_COMPLETE_PAYLOAD = 0x05,
    }

    /// <summary>
    /// 0x00, 0xC0 and 0xC1 also appear in version_info_type_t, so a request type converts to the
    /// matching version type by value.
    /// </summary>
    public enum ver_info_request_type_t
    {
        HOST_SW_VER = 0x00,
        ACCY_NAME = 0xC0,
        ACCY_HW_VER = 0xC1
    }

    public enum version_info_type_t
    {
        FRSM_SW_VERSION = 0x00,
        FRSM_HW_NAME = 0xC0,
        FRSM_HW_VERSION = 0xC1,
        VERSION_INFO_TYPE_ACCY_SERIAL_NUMBER = 0x42,
        VERSION_INFO_TYPE_OTHER_TYPE_LITE_SOFTWARE_VERSION = 0xF2
    }

    /// <summary>
    /// 0x02 and 0x03 have no name, so a reply carrying either casts to an unnamed value.
    /// </summary>
    public enum xcmp_reply_result_t
    {
        REPLY_SUCCESS = 0x00,
        REPLY_FAILURE = 0x01,
        REPLY_INVALID_PARA = 0x04,
    }

    public enum button_types_t
    {
        MOMENTARY_BUTTON = 0x00,
        EXTERNAL_SWITCH = 0x01,
        RELATIVE_STATIC_SWITCH = 0x02,
        ABSOLUTE_STATIC_SWITCH = 0x03
    }

    /// <summary>
    /// Each reply code for a setting is the matching set code plus 0x80: SET_INCR_SIZE 0x06 pairs
    /// with REPLY_STEPS_PER_INCR 0x86, and so on up to 0x09 and 0x89.
    /// </summary>
    public enum xcmp_msg_volume_ctrl_function_t
    {
        NO_FUNCTION = 0x00,
        INCREMENT = 0x01,
        DECREMENT = 0x02,
        MAX_VOLUME = 0x03,
        MIN_VOLUME = 0x04,
        SPECIFIED_VALUE = 0x05,
        SET_INCR_SIZE = 0x06,
        SET_MIN_USER_VOL = 0x07,
        SET_ALERT_TONE_OFFSET = 0x08,
        SET_MAX_USER_VOL = 0x09,
        REPLY_CURR_VOL_SETTING = 0x80,
        REPLY_STEPS_PER_INCR = 0x86,
        REPLY_MIN_USER_VOL = 0x87,
        REPLY_ALERT_TONE_OFFSET = 0x88,
        REPLY_MAX_USER_VOL = 0x89
    }

    public enum control_button_state_id_t
    {
        CM_ORANGE_BUTTON = 0x00,
        CM_PROG1 = 0x01,
        CM_VOLUME_UP = 0x02,
        CM_VOLUME_DOWN = 0x03
    }

    /* Extended radio mic control definitions */
    public enum radio_mic_type_t
    {
        RADIO_MIC_CTRL_MIC_TYPE_INTERNAL = 0x00,
        RADIO_MIC_CTRL_MIC_TYPE_EXTERNAL = 0x01,
        RADIO_MIC_CTRL_MIC_TYPE_UNSUPPORTED = 0x0F
    }

    /// <summary>
    /// Shares the values 0x00, 0x01, 0x04, 0x11 and 0xFF with mic_state_t, so the same byte reads
    /// the same under either type.
    /// </summary>
    public enum radio_mic_state_t
    {
        RADIO_MIC_CTRL_MIC_STATE_DISABLED = 0x00,
        RADIO_MIC_CTRL_MIC_STATE_ENABLED = 0x01,
        RADIO_MIC_CTRL_MIC_STATE_NOISE_SUPPRESSED = 0x04,
        RADIO_MIC_CTRL_MIC_STATE_ENABLED_SEL = 0x11,
        RADIO_MIC_CTRL_MIC_STATE_UNSUPPORTED = 0xFF
    }

    /// <summary>
    /// Signal type byte of a mic control broadcast.
    /// </summary>
    public enum sig_type_t
    {
        SIG_TYPE_ANALOG = 0x00,
        SIG_TYPE_DIGITAL = 0x01,
        SIG_TYPE_INVALID = 0xFF
    }

    /* ======================= Xcmp msg and Device API data structures ======================= */
}
