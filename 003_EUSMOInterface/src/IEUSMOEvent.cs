/*
 * Receiver to which backup and restore objects report progress percentages, completion, notices
 * and aborts.
 */
namespace EUSMOInterface
{
    public interface IEUSMOEvent
    {
        void PercentEvent(int iPercent);
        void CommpleteEvent(string msg);
        void NotifyEvent(string msg);
        /// <summary>
        /// 被中止，发现者通过AbortEvent事件来发出这个消息
        /// </summary>
        void AbortEvent();
    }
}
