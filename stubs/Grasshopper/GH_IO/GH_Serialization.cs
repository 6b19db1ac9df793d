// Stand-in for GH_IO's archive writer/reader (GH_IO.Serialization): the host can't be had here.
// A chunk is a plain key-value store; nothing is written to disk.
using System;
using System.Collections.Generic;

namespace GH_IO.Serialization
{
    public interface GH_IWriter
    {
        void SetBoolean(string name, bool value);
        void SetString(string name, string value);
    }

    public interface GH_IReader
    {
        bool GetBoolean(string name);
        bool TryGetBoolean(string name, ref bool value);
        bool TryGetString(string name, ref string value);
    }

    public class GH_LooseChunk : GH_IWriter, GH_IReader
    {
        private readonly Dictionary<string, object> m_items = new Dictionary<string, object>();

        public void SetBoolean(string name, bool value) => m_items[name] = value;
        public void SetString(string name, string value) => m_items[name] = value;

        private T Get<T>(string name) =>
            m_items.TryGetValue(name, out object v) && v is T t ? t : throw new KeyNotFoundException($"No {typeof(T).Name} item named {name}");

        public bool GetBoolean(string name) => Get<bool>(name);

        public bool TryGetBoolean(string name, ref bool value)
        {
            if (!(m_items.TryGetValue(name, out object v) && v is bool b)) return false;
            value = b;
            return true;
        }

        public bool TryGetString(string name, ref string value)
        {
            if (!(m_items.TryGetValue(name, out object v) && v is string s)) return false;
            value = s;
            return true;
        }
    }
}
