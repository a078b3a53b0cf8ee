using System;

namespace EVVETIA.GEN.Tools
{
    /// <summary>
    /// Display text of an enum member, e.g. [StringValue("M-Unit")] MUnit.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false)]
    public class StringValueAttribute : Attribute
    {
        private string m_Value;

        public StringValueAttribute(string value)
        {
            m_Value = value;
        }

        public string Value
        {
            get { return m_Value; }
        }
    }
}
