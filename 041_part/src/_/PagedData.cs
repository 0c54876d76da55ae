using Newtonsoft.Json;

namespace 낰;

/// <summary>
/// 조회 기능 공통 데이터
/// </summary>
internal abstract class PagedData<T>
{
    private short totalPage;
    private short currentPage;
    private short totalSize;

    /// <summary>
    /// 전체 페이지수
    /// </summary>
    [JsonProperty("total_page")]
    public short TotalPage
    {
        get { return totalPage; }
        set { totalPage = value; }
    }

    /// <summary>
    /// 현재 페이지
    /// </summary>
    [JsonProperty("current_page")]
    public short CurrentPage
    {
        get { return currentPage; }
        set { currentPage = value; }
    }

    /// <summary>
    /// 전체 건수
    /// </summary>
    [JsonProperty("total_size")]
    public short TotalSize
    {
        get { return totalSize; }
        set { totalSize = value; }
    }
    /// <summary>
    /// May be null when the reply omits the list.
    /// </summary>
    internal abstract T[] Items { get; }
}
