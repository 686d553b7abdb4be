// Accessory configuration (codeplug): the elements described by the resource file and their
// packing in the device's two codeplug layouts.
// Version 0: one 5-byte item per element, [index u8, value u32]; index 0xFF marks an unused item.
// Version 1: one record per element, [index u16, length u16, data]; numbers are 4 bytes, arrays
// (TextBox elements) are `size`-byte words.
using System.Collections.Generic;
using System.Linq;
using accyUtils;

namespace accycp
{
    public class Element
    {
        public ushort index;
        public string tag, type, label, datatype, component, description;
        public byte size, sizeArrLength, q_format;
        public string[] items, dialog;
        public decimal[] itemValues, defaultValue, value;
        public decimal minimum, maximum, step;
        public bool edit, show;
        public ushort product;
        public object control, controlLbl;
    }

    public static class codeplug
    {
        public const ushort ALL_PRODUCTS = 254;
        public const uint RESERVED = 0xDEADDEAD; // value of an item the device did not report
        const int ITEM_SIZE = 5;
        const byte NO_ITEM = 0xFF;

        public static Dictionary<string, Element> cpDict = new Dictionary<string, Element>();
        public static byte[] cpItemsCount = new byte[ALL_PRODUCTS + 1];

        static IEnumerable<Element> ElementsOf(byte product)
        {
            return cpDict.Values.Where(e => e.product == product || e.product == ALL_PRODUCTS);
        }

        /// <summary>Writes value[0] of each of the product's elements into buffer (cpItemsCount × 5 bytes); spare items are marked unused.</summary>
        public static void packCodeplugData(byte product, ref byte[] buffer)
        {
            for (int offset = 0; offset + ITEM_SIZE <= buffer.Length; offset += ITEM_SIZE)
                AccyUtils.writeByte(buffer, offset, NO_ITEM);
            int at = 0;
            foreach (Element e in ElementsOf(product))
            {
                if (at + ITEM_SIZE > buffer.Length) break;
                AccyUtils.writeByte(buffer, at, (byte)e.index);
                AccyUtils.writeUInt32(buffer, at + 1, e.value == null || e.value.Length == 0 ? RESERVED : (uint)e.value[0]);
                at += ITEM_SIZE;
            }
        }

        /// <summary>Sets value[0] of the product's elements from version-0 items; elements missing from data get RESERVED.</summary>
        public static void unpackCodeplugData(byte product, byte[] data)
        {
            Dictionary<byte, uint> items = new Dictionary<byte, uint>();
            for (int at = 0; at + ITEM_SIZE <= data.Length; at += ITEM_SIZE)
                if (data[at] != NO_ITEM)
                    items[data[at]] = (uint)(data[at + 1] << 24 | data[at + 2] << 16 | data[at + 3] << 8 | data[at + 4]);
            foreach (Element e in ElementsOf(product))
            {
                uint v;
                e.value = new decimal[] { items.TryGetValue((byte)e.index, out v) ? v : RESERVED };
            }
        }

        /// <summary>Sets the values of the product's element named by one version-1 record; an empty record gives RESERVED.</summary>
        public static void unpackCodeplugData_Ver1(byte product, byte[] data)
        {
            if (data.Length < 4) return;
            ushort index = (ushort)(data[0] << 8 | data[1]);
            int length = System.Math.Min(data[2] << 8 | data[3], data.Length - 4);
            foreach (Element e in ElementsOf(product).Where(el => el.index == index))
            {
                if (length == 0)
                    e.value = new decimal[] { RESERVED };
                else if (e.type != "TextBox" && length == 4)
                    e.value = new decimal[] { (uint)(data[4] << 24 | data[5] << 16 | data[6] << 8 | data[7]) };
                else
                {
                    int size = e.size > 0 && e.size <= 4 ? e.size : 1;
                    e.value = Enumerable.Range(0, length / size)
                                        .Select(i => (decimal)Enumerable.Range(0, size).Aggregate(0u, (v, k) => v << 8 | data[4 + i * size + k]))
                                        .ToArray();
                }
            }
        }
    }
}
