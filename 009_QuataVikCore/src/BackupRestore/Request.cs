/*
 * Carries one request's database name and caption, file name and a size value, along with a mode
 * that the constructor fixes and that is exposed read-only.
 */
namespace QuataVik.Core.BackupRestore
{
    public class Request
    {
        #region Column
        public string DBName { get; set; }
        public string DBCaption { get; set; }
        public string FileName { get; set; }
        public long CompSize { get; set; }
        #endregion
        
        #region Current mode
        private RequestModes mMode;
        public RequestModes Mode
        {
            get { return mMode; }
        }
        #endregion

        public Request(RequestModes Mode)
        {
            mMode = Mode;

            // String columns start empty rather than null, and CompSize keeps its default of 0.
            DBName = "";
            FileName = "";
            DBCaption = "";
        }
    }
}
