/*
 * Builds the JSON body posted to the list endpoints. By default, Root holds one Filter and one
 * Sorting, which mean "id > 0, ascending by id", with limit "200" and offset "0".
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Filtre
{
    public class Filter
    {
        public string field { get; set; } = "id";
        /// <summary>
        /// The @ prefix allows a property named after the C# keyword, and the property is
        /// serialized as "operator".
        /// </summary>
        public string @operator { get; set; } = ">";
        public string value { get; set; } = "0";

        public Filter()
        {

        }

        /// <summary>
        /// The field stays "id", so Filter("150") means id &gt; 150, and Filter("150", "&lt;")
        /// means id &lt; 150.
        /// </summary>
        public Filter(string id, string oprtr = ">")
        {
            this.value = id;
            this.@operator = oprtr;
        }


    }

    public class Root
    {
        public List<Filter> filters { get; set; }
        public List<Sorting> sorting { get; set; }
        public string @params { get; set; } = "";
        public string limit { get; set; } = "200";
        public string offset { get; set; } = "0";

        public Root()
        {
            filters = new List<Filter>();
            sorting = new List<Sorting>();
            filters.Add(new Filter());
            sorting.Add(new Sorting());
        }

        public Root(string id)
        {
            filters = new List<Filter>();
            sorting = new List<Sorting>();
            filters.Add(new Filter(id,">"));
            sorting.Add(new Sorting());

        }

        /// <summary>
        /// The limit is turned into a string. For example, Root("150", 50) sends filter id &gt;
        /// 150, sorting id ascending, limit "50" and offset "0".
        /// </summary>
        public Root(string id, int limit,string oprtr = ">")
        {
            this.limit = limit.ToString();
            filters = new List<Filter>();
            sorting = new List<Sorting>();
            filters.Add(new Filter(id, oprtr));
            sorting.Add(new Sorting());
        }

        public string Json()
        {
            return JsonConvert.SerializeObject(this);
        }
    }

    public class Sorting
    {
        public string field { get; set; } = "id";
        public string sort { get; set; } = "asc";
    }
}
