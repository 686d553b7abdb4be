using System;
using static XnlXcmpDevice.cSource.Xnl_machine.device_implementations.xnl_device.device;
using accyUtils;

namespace XnlXcmpDevice
{
    /* Descriptor - Each device should include attributes where its values apply to the device. */
    public struct device_descriptor_t
    {
        /// <summary>
        /// One descriptor entry: an attribute ID followed by its value.
        /// </summary>
        public const byte message_size = 2;
        public byte attribute_id { get; set; }      /* attribute identifier e.g. audio speaker, control head, power etc */
        public byte attribute_value { get; set; }   /* value that corresponds to the attribute identifier listed above. */

        public byte[] ToByteArray()
        {
            byte[] bytes = new byte[message_size];
            AccyUtils.writeByte(bytes, 0, this.attribute_id);
            AccyUtils.writeByte(bytes, 1, this.attribute_value);
            return bytes;
        }
    }

    /// <summary>
    /// Outgoing device-init broadcast. ToByteArray always returns 21 bytes (11 fixed plus a 10-byte
    /// descriptor area), and the send size given separately sets how many are sent.
    /// </summary>
    public class xcmp_msg_device_init_status_broadcast_t
    {
        /* Fixed size is 11 bytes plus auxillary data if the device driver wishes. */
        public const byte message_size = 21;
        public UInt16 opcode { get; set; }              /* 0xB400 - device initialization status opcode. */
        public UInt32 version { get; set; }             /* XSM should set to 0x00000001, as per the spec for XCMP 2.1 */
        public byte init_type { get; set; }             /* type of dev. init status message (value will be either 0 or 1, as defined above).*/
        public byte device_type { get; set; }           /* device type of this XNL driver. */
        public UInt16 device_status { get; set; }       /* status of the device. */
        public byte device_descriptor_size { get; set; }/* size of the remaining message structure. */
        /// <summary>
        /// Sized to DEVINIT_MSG_DEV_DESCRIPTOR_MAX_DATA. The sender rejects descriptors that are
        /// longer.
        /// </summary>
        public byte[] dev_descriptor_data = new byte[xcmp_msg_dev_init_status.DEVINIT_MSG_DEV_DESCRIPTOR_MAX_DATA];

        public byte[] ToByteArray()
        {
            // Layout: opcode at 0, version at 2 to 5, type at 6, device type at 7, status at 8 and
            // 9, descriptor size at 10, descriptor from 11.
            byte[] bytes = new byte[message_size];
            AccyUtils.writeUInt16(bytes, 0, this.opcode);
            AccyUtils.writeUInt32(bytes, 2, this.version);
            AccyUtils.writeByte(bytes, 6, this.init_type);
            AccyUtils.writeByte(bytes, 7, this.device_type);
            AccyUtils.writeUInt16(bytes, 8, this.device_status);
            AccyUtils.writeByte(bytes, 10, this.device_descriptor_size);
            this.dev_descriptor_data.CopyTo(bytes, 11);
            return bytes; 
        }
    }

    /// <summary>
    /// Builds the device-init announcement and parses the radio's init-status broadcasts during the
    /// handshake.
    /// </summary>
    public class xcmp_msg_dev_init_status
    {
        /* XCMP Message Masks and Static Values */
        public const UInt16 XCMP_MSG_OPCODE_BROADCAST_DEVICE_INITIALIZATION_STATUS = 0xB400;

        /* Device status version number. As of 3/15/13, this must always be 0x00000001 */
        public const UInt32 XCMP_MSG_DEVICE_INIT_STATUS_VERSION_NUMBER = 0x01;

        /* Device initialization status types. */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_TYPE_STATUS = 0x00;     /* Status - Transmitted by the device to advertise device status if +DinC supported or EApp configuration is known by the accessory. */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_TYPE_COMPLETE = 0x01;     /* Completion - Used when XSM is ready for the device to begin broadcasting. */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_TYPE_UPDATE = 0x02;     /* Update - Device to transmit if it wants to update selected Attributes of its device descriptor. */
        /* Device types, used when setting the value of descriptor_data.device_type. */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DEVICE_TYPE_EXTERNAL_MIC = 0x09;    /* External wireless mic */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DEVICE_TYPE_PC_APPLICATION = 0x0A;  /* PC application */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DEVICE_TYPE_COLLABORATIVE_DEVICE = 0x0D;  /* Collaborative device */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DEVICE_TYPE_EXTERNAL_ACCY = 0x0B;  /* External accy */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DEVICE_TYPE_CONTROL_HEAD = 0x02;    /* control head */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DEVICE_TYPE_VEHICULAR_ADAPTER = 0x06;   /* Vehicular adapter, a.k.a. Remote Speaker/Mic, RSM etc. */
        /* Device status field of dev_init_dev_info structure. */
        public const UInt16 XCMP_MSG_DEVICE_INIT_STATUS_DEVICE_STATUS_NO_ERRORS = 0x0000;    /* no errors, normal operation. */
        public const UInt16 XCMP_MSG_DEVICE_INIT_STATUS_DEVICE_STATUS_FATAL_ERROR = 0x8000;    /* model specific fatal error */
        public const UInt16 XCMP_MSG_DEVICE_INIT_STATUS_DEVICE_STATUS_NON_FATAL_ERROR = 0x4000;    /* model specific non-fatal error */
        /* Descriptor Attributes, used when setting the value of descriptor_data.dev_descriptor_data. */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_ATTRIB_SPEAKER = 0x03;    /* Indicates that the device has an audio speaker. */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_VALUE_SPEAKER_NONE = 0x00;    /* Hidden speaker. */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_VALUE_NO_POWER = 0x2;
        /* Device driver MUST use one of the values listed above. It CANNOT use a value greater than this! */
        /* Defined in PTD - Supported types of speakers the RSM can interface to. */
        public const byte XCMP_DEVICE_SPKR_WIRELESS_PWR = 0x04;   /* Wireless - 5 V is available */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_ATTRIB_MIC = 0x10;    /* Mic type = 0x10, Indicates that the device has a microphone & the value gives the noise suppression level of mic */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_VALUE_MIC_NONE = 0x00;    /* Indicates no microphone */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_VALUE_NOISE_SUP = 0x03;    /* hidden mic - noise suppression Bits 0 and 1 (0 lowest and 3 highest noise suppression) */
        /* Device driver MUST use one of the values listed above. It CANNOT use a value greater than this! */
        /* Defined in PTD - Supported types of mics the RSM can interface to. */
        public const byte XCMP_DEVICE_MIC_WIRELESS = 0x02;   /* Wireless - 5 V is available */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_ATTRIB_CONTROL_ID = 0x12;   /* Control ID */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_VALUE_VOLUME = 0x01;   /* Volume control */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_VALUE_KEYPAD_TYPE = 0x09;   /* keypad */
        /* Device driver MUST use one of the values listed above. It CANNOT use a value greater than this! */
        /* Defined in PTD - Supported types of keypads the RSM can interface to. */
        public const byte XCMP_DEVICE_KEYPAD_VALUE = 0x00;   /* Vehicular Adapter FPx or ASD */

        /// <summary>
        /// Programmable-button attribute ID 0x16. Its value constant below gives six buttons.
        /// </summary>
        public const byte XCMP_MSG_DEF_DEVICE_INIT_STATUS_DESCRIPTOR_NUM_OF_PROGRAMMABLE_BUTTON = 0x16;
        public const byte XCMP_DEVICE_NUM_OF_PROGRAMMABLE_BUTTON_SIX = 0x06;

        /* Size of the XCMP device initialization message, used to ensure enough bytes to read out the different fields 
        of the message. At the very minimum, version, init_type, dev_type, and dev_status must exist. */
        public const byte XCMP_DEVINIT_MSG_MIN_SIZE_CHK = 5;

        /* Size of the fixed fields of the transmit device initialization message */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_TX_MIN_MSG_SIZE = 11;

        /* Maximum number of bytes that the device descriptor supports */
        public const byte DEVINIT_MSG_DEV_DESCRIPTOR_MAX_DATA = 10;

        /*
        * xcmp_msg_tx_devinitsts_status is a XCMP protocol function used to build
        * a XCMP Device initialization status message.
        */
        public static success_failure_t xcmp_msg_tx_devinitsts_status
        (
            /* Device status version number. As of 3/15/13, this must always be 0x00000001 */
           UInt32 version,

            /* Device initialization status type. */
           byte init_status,

            /* Device type, used when setting the value of descriptor_data.device_type. */
           byte dev_type,

            /* Device status field */
           UInt16 dev_status,

            /* size, in octets, of the descriptor_data field. */
           byte desc_size,

            /* Parameters of desc_size represent a device driver supplied byte array of length desc_size. */
            byte[] attrib_values
        )
        {
            var status = success_failure_t.FAILURE;
            try
            {
                xcmp_msg_device_init_status_broadcast_t xcmp_msg_device_init_status_bcast = new xcmp_msg_device_init_status_broadcast_t();
                // The send size starts at the 11 fixed bytes and grows by one for each descriptor
                // byte. For example, a six-byte descriptor gives 17.
                byte msg_payload_size = XCMP_MSG_DEVICE_INIT_STATUS_TX_MIN_MSG_SIZE;

                /* Fill the XCMP message */
                xcmp_msg_device_init_status_bcast.opcode = XCMP_MSG_OPCODE_BROADCAST_DEVICE_INITIALIZATION_STATUS;	/* opcode for device status is always 0xB400. */
                xcmp_msg_device_init_status_bcast.version = version;							/* version is always as defined in device_init.h */
                xcmp_msg_device_init_status_bcast.init_type = init_status;						/* init_status is one of the device initiation status types described above. */
                xcmp_msg_device_init_status_bcast.device_type = dev_type;							/* device type */
                xcmp_msg_device_init_status_bcast.device_status = dev_status;						/* is all 0's unless there's a fault on the device. */
                xcmp_msg_device_init_status_bcast.device_descriptor_size = desc_size;					/* size of the descriptor data. */

                /* if the size of the descriptor data is greater than 0, copy the descriptor portion of the message from attrib_values to the output message */
                if ((desc_size > 0) && (attrib_values == null))
                {
                    return success_failure_t.FAILURE;
                }
                // The length is checked before copying so the 10-byte descriptor area cannot
                // overflow.
                if (desc_size <= DEVINIT_MSG_DEV_DESCRIPTOR_MAX_DATA)
                {
                    for (int i = 0; i < desc_size; i++, msg_payload_size++)
                    {
                        xcmp_msg_device_init_status_bcast.dev_descriptor_data[i] = attrib_values[i];
                    }
                }
                else
                {
                    return success_failure_t.FAILURE;
                }

                /* Send the XCMP message */
                status = xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_DATA_MSG_BRDCST, xcmp_msg_device_init_status_bcast.ToByteArray(), msg_payload_size);
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }

            return status;
        }

        /// <summary>
        /// Parses a device-init broadcast after its opcode. Only the STATUS type is stored, and
        /// success means the caller should reply.
        /// </summary>
        public static success_failure_t xcmp_msg_rx_wait_device_init(UInt16 xcmp_payload)
        {
            var rx_status = success_failure_t.FAILURE;
            try
            {
                byte init_sts_type = 0;

                // Skips the four-byte version field, which is not checked.
                xcmp_config.xcmp_discard_buffer_bytes(4);
                init_sts_type = xcmp_config.xcmp_get_1byte();

                if (init_sts_type == xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_TYPE_STATUS)
                {
                    device_status_info_t dev_status_info = new device_status_info_t();
                    // Field order follows the wire: device type(1), status(2, big-endian),
                    // descriptor size(1), then that many descriptor bytes.
                    dev_status_info.device_type = xcmp_config.xcmp_get_1byte();
                    dev_status_info.device_status = xcmp_config.xcmp_get_2bytes();
                    dev_status_info.dev_descr_size = xcmp_config.xcmp_get_1byte();

                    // The descriptor size comes from the message and is not checked against
                    // payload length, so a short payload fills the rest with zeros from the
                    // reader.
                    dev_status_info.device_descriptor = new byte[dev_status_info.dev_descr_size];
                    for (int i = 0; i < dev_status_info.dev_descr_size; i++)
                    {
                        dev_status_info.device_descriptor[i] = xcmp_config.xcmp_get_1byte();
                    }
                    /* If this is a device status message, save the payload info and return continue waiting */
                    xnl_device.device.device_status_info.Add(dev_status_info);
                    rx_status = success_failure_t.SUCCESS;
                }
                else
                {
                    /* else if this isn't a device status message then return an error */
                    rx_status = success_failure_t.FAILURE;
                }

            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }

            return rx_status;
        }

        /// <summary>
        /// Returns the init type so the caller can pick between COMPLETE and UPDATE. It returns 0
        /// on an exception.
        /// </summary>
        public static byte xcmp_msg_rx_device_init_done(UInt16 xcmp_payload)
        {
            byte init_sts_type = 0;
            try
            {
                // Skips the four-byte version, just as the STATUS parser does.
                xcmp_config.xcmp_discard_buffer_bytes(4);
                /* Grab the init status type */
                init_sts_type = xcmp_config.xcmp_get_1byte();

                /* If this is an update message, save the payload info */
                if (init_sts_type == xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_TYPE_UPDATE)
                {
                    device_status_info_t dev_status_info = new device_status_info_t();
                    dev_status_info.device_type = xcmp_config.xcmp_get_1byte();
                    dev_status_info.device_status = xcmp_config.xcmp_get_2bytes();
                    dev_status_info.dev_descr_size = xcmp_config.xcmp_get_1byte();

                    dev_status_info.device_descriptor = new byte[dev_status_info.dev_descr_size];
                    for (int i = 0; i < dev_status_info.dev_descr_size; i++)
                    {
                        dev_status_info.device_descriptor[i] = xcmp_config.xcmp_get_1byte();
                    }
                    xnl_device.device.device_status_info.Add(dev_status_info);
                }

            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }

            return init_sts_type;
        }
    }
}
