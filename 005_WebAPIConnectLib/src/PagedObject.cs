using System.Collections.Generic;

namespace WebUtils.Utils
{
    // One page of a list the web API answers.
    public class PagedObject<T>
    {
        public List<T> Items { get; set; }
    }

    public class PagedObjectForDeserialize<T>
    {
        public List<T> Items { get; set; }
    }
}
