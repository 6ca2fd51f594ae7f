/*
 * Copies plug-in extra data between the SDK PlugExtraData and the legacy clsPlugExtraData,
 * handling unnamed entries first and then named ones. Converting to the modern type turns every
 * value into a string, so readers of the result must parse or deserialize values themselves.
 */
using System;
using HomeSeer.PluginSdk.Devices;
using Newtonsoft.Json;
using clsPlugExtraData = HomeSeerAPI.PlugExtraData.clsPlugExtraData;

namespace ZenmeTo.Devices.Util;

public static class Ped
{
    public static clsPlugExtraData ToLegacyType(this PlugExtraData plugData)
    {
        clsPlugExtraData legacyPed = new();
        // Unnamed values are copied in order, and each named value is then fetched by key from the
        // source.
        foreach (var unnamed in plugData.UnNamed)
        {
            legacyPed.AddUnNamed(unnamed);
        }

        foreach (var key in plugData.NamedKeys)
        {
            legacyPed.AddNamed(key, plugData[key]);
        }

        return legacyPed;
    }

    public static PlugExtraData ToModernType(this clsPlugExtraData plugData)
    {
        PlugExtraData modernPed = new();
        var unnamed = plugData.GetAllUnNamed();
        if (unnamed != null)
        {
            foreach (object o in unnamed)
            {
                // Primitives, strings and enums are stored as their ToString text: an int 5
                // becomes "5" and an enum becomes its member name. Any other object is stored as
                // Newtonsoft JSON text.
                if (o.GetType().IsPrimitive || o is string || (o as Enum) != null)
                {
                    modernPed.AddUnNamed(o.ToString());
                }
                else
                {
                    // serialize as json object, the consumer will be responsible for deserializing
                    modernPed.AddUnNamed(JsonConvert.SerializeObject(o));
                }
            }
        }

        var namedKeys = plugData.GetNamedKeys();
        // When there are no named keys, the result returns with only the unnamed entries already
        // added.
        if (namedKeys == null)
        {
            return modernPed;
        }

        foreach (var key in namedKeys)
        {
            var namedValue = plugData.GetNamed(key);
            if (namedValue.GetType().IsPrimitive || namedValue is string || (namedValue as Enum) != null)
            {
                modernPed.AddNamed(key, namedValue.ToString());
            }
            else
            {
                // serialize as json object, the consumer will be responsible for deserializing
                modernPed.AddNamed(key, JsonConvert.SerializeObject(namedValue));
            }
        }

        return modernPed;
    }
}
