/*
 * Turns a JSON message from the data channel into a stream message of QuavaBexData that carries
 * the snapshot flag; messages on any other channel yield null.
 */
namespace QuavaBex
{
    class QuavaBexDataParser:Common.MessageParserBase
    {
        public QuavaBexDataParser(System.Text.Json.JsonSerializerOptions options,Common.ConnectionContext context) : base(options,context)
        {

        }
        protected override void ParseMessage(ref System.Text.Json.JsonElement element,string channel,bool isSnapshot,out object result)
        {
			result = null;
            if (channel==Channels.Data.Decode())
            {
				var st=System.Text.Json.JsonSerializer.Deserialize<Common.StreamMessage<QuavaBexData>>(element,SerializerOptions);
				// A JSON null element deserializes to null, so result stays null.
				if(st!=null)
				{
					st.IsSnapshot=isSnapshot;
					result=st;
				}

            }
        }
    }
}
