/*
 * Reports a bad XML setting with its path and offending value.
 */
using System;

namespace ecrprint
{
    class InvalidXmlSetting : Exception
    {
        public InvalidXmlSetting(string path, string value) : base("Invalid xml setting - \"" + path + "\" = \"" + value + "\"")
        { }
    }
}
