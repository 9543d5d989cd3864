// Stand-in for the framework's GBasic.GItemList: a list of GItems, as a GComboBox shows them.
using System.Collections.Generic;

namespace GBasic
{
    public partial class GItemList : List<GItem>
    {
        /// <summary>The two flags are the till's list options (sorted, with an empty item); 001 passes False, False,
        /// which is all this stand-in does: items stay in the order they are added.</summary>
        public GItemList(bool sorted, bool withEmptyItem) { }
    }
}
