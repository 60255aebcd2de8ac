// Stand-in for DotNetNuke's content items (DNN, the host program, is not in this project): the base
// of ModuleInfo, whose page it holds.
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Entities.Content
{
    public class ContentItem
    {
        public int TabID = Null.NullInteger;
    }
}
