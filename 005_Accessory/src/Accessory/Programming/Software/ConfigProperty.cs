/*
 * Lists configuration property kinds numbered from 1 upward; only Index is set, so Tag is 2 and
 * Dialog is 18.
 */
using System;

namespace Accessory.Programming.Software
{
    public enum ConfigProperty : int
    {
        Index = 1,
        Tag,
        Type,
        Size,

        Q_Format,
        Label,
        Datatype,

        Items,
        ItemValues,

        Minimum,
        Maximum,
        Step,
        Default,

        Component,
        Edit,
        Show,

        Description,
        Dialog,
    }
}
