// Stand-in for the maker's wyProfile library: reads and writes values of an INI file (section, key, path)
// through the ini-parser package.
using System.IO;
using System.Text;
using IniParser;
using IniParser.Model;

namespace wyProfile
{
    public class Profile
    {
        private readonly FileIniDataParser mParser = new FileIniDataParser();

        private IniData Load(string path)
        {
            return File.Exists(path) ? mParser.ReadFile(path, Encoding.UTF8) : new IniData();
        }

        public string ReadStringValue(string section, string key, string path)
        {
            return Load(path)[section][key] ?? "";
        }

        public int ReadIntValue(string section, string key, string path)
        {
            int value;
            return int.TryParse(ReadStringValue(section, key, path), out value) ? value : 0;
        }

        public void WriteStringValue(string section, string key, string value, string path)
        {
            IniData data = Load(path);
            data[section][key] = value;
            mParser.WriteFile(path, data, new UTF8Encoding(false));
        }

        public void WriteIntValue(string section, string key, int value, string path)
        {
            WriteStringValue(section, key, value.ToString(), path);
        }
    }
}
