/*
 * Base for wrappers around Redemption COM objects: each wrapper records the wrappers it hands out
 * in ChildObjects and disposes every one of them when it is itself disposed.
 */
using System;
using System.Collections.Generic;

namespace DallaNor
{
    public abstract class BaseVELTEVANObj : IDisposable
    {
        public List<BaseVELTEVANObj> ChildObjects;
        public object otherObj;

        /// <summary>
        /// Leaves ChildObjects null, so Dispose skips child cleanup for objects built this way.
        /// </summary>
        protected BaseVELTEVANObj(object obj)
        {
            otherObj = obj;
        }

        protected BaseVELTEVANObj()
        {
            ChildObjects = new List<BaseVELTEVANObj>();
        }

        public virtual void Dispose()
        {
            if (ChildObjects != null) {
                for (int i = 0; i < ChildObjects.Count; i++) {
                    BaseVELTEVANObj result = ChildObjects[i];
                    result.Dispose();
                }
            }
        }
    }
}
