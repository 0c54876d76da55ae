/*
 * Generic wrapper for one page of a paginated JSON reply: the page counters plus that page's items
 * as an array of T. The counters are copied as received. Nothing checks that Items length matches
 * PageSize or that CurrentPage lies within TotalPage. Items stays null if the field is absent.
 */
using Newtonsoft.Json;

namespace 납;

internal class Page<T>
{
    private int currentPage;

    private int pageSize;

    private int totalNum;

    private int totalPage;

    private T[] items;

    [JsonProperty("currentPage")]
    public int CurrentPage
    {
        get
        {
            return currentPage;
        }
        set
        {
            currentPage = value;
        }
    }

    [JsonProperty("pageSize")]
    public int PageSize
    {
        get
        {
            return pageSize;
        }
        set
        {
            pageSize = value;
        }
    }

    [JsonProperty("totalNum")]
    public int TotalNum
    {
        get
        {
            return totalNum;
        }
        set
        {
            totalNum = value;
        }
    }

    [JsonProperty("totalPage")]
    public int TotalPage
    {
        get
        {
            return totalPage;
        }
        set
        {
            totalPage = value;
        }
    }

    [JsonProperty("items")]
    public T[] Items
    {
        get
        {
            return items;
        }
        set
        {
            items = value;
        }
    }
}
