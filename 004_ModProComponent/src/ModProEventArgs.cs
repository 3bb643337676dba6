using System;
using System.Collections;

namespace ModProComponent
{
    ////
    // ModProEventArgs: 数据通信服务的事件参数封装
    ////
    public class ModProEventArgs : EventArgs
    {
        private int uid; //响应的服务端序号
        private ArrayList data; //响应的数据
        private bool isTimeout; //服务端响应是否超时
       
        /// <summary>
        /// 构造函数1
        /// </summary>
        /// <param name="uid">序号</param>
        /// <param name="data">数据</param>
        public ModProEventArgs(int uid,ArrayList data)
        {
            this.uid = uid;
            this.data = data;
            isTimeout = false;
        }

        /// <summary>
        /// 构造函数2
        /// </summary>
        /// <param name="uid">序号</param>
        /// <param name="timeout">超时标志</param>
        public ModProEventArgs(int uid,bool timeout)
        {
            this.uid = uid;
            isTimeout = timeout;
        }

        /// <summary>
        /// 获取编号
        /// </summary>
        /// <returns></returns>
        public int GetUid()
        {
            return this.uid;
        }

        /// <summary>
        /// 获取通信包数据
        /// </summary>
        /// <returns></returns>
        public ArrayList GetDatas()
        {
            return this.data;
        }

        /// <summary>
        /// 获取超时标识
        /// </summary>
        /// <returns></returns>
        public bool IsTimeout()
        {
            return this.isTimeout;
        }
    }
}
