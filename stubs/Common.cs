// Stand-in for the maker's wyCommon library: the program only creates Common.
namespace wyCommon
{
    public class Common
    {
    }
}
