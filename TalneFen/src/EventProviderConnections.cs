/*
 * Connects COM connection-point events to .NET handlers for three outgoing interfaces, with one
 * provider class per interface wrapping an object cast to IConnectionPointContainer. On the first
 * add, a provider finds its connection point. Each add creates a sink helper that holds the
 * handler, advises the connection point with it, and keeps the helper and its cookie in a list.
 * Each remove finds the first helper holding an equal delegate for that event and unadvises its
 * cookie. When that helper was the last one in the list, the remove also releases the connection
 * point and clears the list, so the next add starts over. Every add and remove on a provider locks
 * on that provider instance.
 */
namespace TalneFen
{
    internal sealed partial class DIOPCGroupEvent_EventProvider : DIOPCGroupEvent_Event, System.IDisposable
   {
      /// <summary>
      /// Set only by the constructor and kept for the provider's lifetime, so Init can look the
      /// connection point up again after the last handler is removed.
      /// </summary>
      private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer = null;
      /// <summary>
      /// Holds one sink helper per added handler, shared by all four events of this provider. It is
      /// null before the first add and again after the last remove, which is how the remove methods
      /// recognise that nothing is connected.
      /// </summary>
      private System.Collections.ArrayList m_aEventSinkHelpers = null;
      /// <summary>
      /// A null value here marks "not connected" and makes the next add call Init.
      /// </summary>
      private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint = null;

      /// <summary>
      /// Does the lazy lookup that every add method triggers while no connection point is held. It
      /// fills both the connection point and a fresh empty helper list.
      /// </summary>
      private void Init()
      {
         System.Guid tmpGuid = typeof(DIOPCGroupEvent).GUID;
         // tmpGuid is the id of the outgoing interface to connect to. If the container does
         // not offer it, FindConnectionPoint throws a COMException and no list is created.
         m_ConnectionPointContainer.FindConnectionPoint(ref tmpGuid, out m_ConnectionPoint);
         m_aEventSinkHelpers = new System.Collections.ArrayList();
      }

      public void add_DataChange(DIOPCGroupEvent_DataChangeEventHandler h)
      {
         // Locking on this serialises all adds and removes of every event on this provider,
         // because they share the same list and connection point.
         System.Threading.Monitor.Enter(this);
         try
         {
            if (m_ConnectionPoint == null)
            {
               Init();
            }
            // Each handler gets its own helper and its own advise. Adding the same handler twice
            // therefore makes two connections, and each needs its own remove.
            DIOPCGroupEvent_SinkHelper tmpSinkHelper = new DIOPCGroupEvent_SinkHelper();
            int cookie = 0;
            // Advise returns a cookie that identifies this one connection. It is stored on the
            // helper so remove can cut exactly this sink.
            m_ConnectionPoint.Advise(tmpSinkHelper, out cookie);
            tmpSinkHelper.m_dwCookie = cookie;
            tmpSinkHelper.m_DataChangeDelegate = h;
            // The helper is added to the list only after Advise succeeds. If Advise throws, the
            // list is unchanged and the finally block still releases the lock.
            m_aEventSinkHelpers.Add(tmpSinkHelper);
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      public void remove_DataChange(DIOPCGroupEvent_DataChangeEventHandler h)
      {
         System.Threading.Monitor.Enter(this);
         try
         {
            // A remove before any add, or after the last handler was removed, finds a null list
            // and does nothing.
            if (m_aEventSinkHelpers != null)
            {
               // cnt is the count before removal, and the loop ends with break right after
               // RemoveAt, so the shifted indices are never read.
               int cnt = m_aEventSinkHelpers.Count;
               for (int index = 0; index < cnt; index++)
               {
                  DIOPCGroupEvent_SinkHelper tmpEventSinkHelper = (DIOPCGroupEvent_SinkHelper)m_aEventSinkHelpers[index];
                  // Helpers created for other events leave this delegate field null, so the null
                  // check skips them before Equals. Delegate equality compares target and method,
                  // so a newly built delegate for the same method on the same object still
                  // matches.
                  if ((tmpEventSinkHelper.m_DataChangeDelegate != null) && (tmpEventSinkHelper.m_DataChangeDelegate.Equals(h)))
                  {
                     m_aEventSinkHelpers.RemoveAt(index);
                     m_ConnectionPoint.Unadvise(tmpEventSinkHelper.m_dwCookie);
                     // cnt <= 1 means the helper just removed was the only one left across all
                     // events. Example: with two handlers, the first remove sees cnt 2 and keeps
                     // the connection point; the second sees cnt 1, releases it and nulls both
                     // fields.
                     if (cnt <= 1)
                     {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                        m_ConnectionPoint = null;
                        m_aEventSinkHelpers = null;
                     }
                     // Only the first matching helper is removed per call; a handler that was
                     // added twice needs two removes. If no helper matches, the loop ends and
                     // nothing changes.
                     break;
                  }
               }
            }
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      public void add_AsyncReadComplete(DIOPCGroupEvent_AsyncReadCompleteEventHandler h)
      {
         System.Threading.Monitor.Enter(this);
         try
         {
            if (m_ConnectionPoint == null)
            {
               // Same lazy setup as in add_DataChange. The AsyncReadComplete helpers go into the
               // same list and hold the same connection point.
               Init();
            }
            DIOPCGroupEvent_SinkHelper tmpSinkHelper = new DIOPCGroupEvent_SinkHelper();
            int cookie = 0;
            m_ConnectionPoint.Advise(tmpSinkHelper, out cookie);
            tmpSinkHelper.m_dwCookie = cookie;
            // Only the AsyncReadComplete field is set, which is what the null check in
            // remove_AsyncReadComplete relies on to ignore helpers of other events.
            tmpSinkHelper.m_AsyncReadCompleteDelegate = h;
            m_aEventSinkHelpers.Add(tmpSinkHelper);
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      public void remove_AsyncReadComplete(DIOPCGroupEvent_AsyncReadCompleteEventHandler h)
      {
         System.Threading.Monitor.Enter(this);
         try
         {
            if (m_aEventSinkHelpers != null)
            {
               int cnt = m_aEventSinkHelpers.Count;
               for (int index = 0; index < cnt; index++)
               {
                  DIOPCGroupEvent_SinkHelper tmpEventSinkHelper = (DIOPCGroupEvent_SinkHelper)m_aEventSinkHelpers[index];
                  if ((tmpEventSinkHelper.m_AsyncReadCompleteDelegate != null) && (tmpEventSinkHelper.m_AsyncReadCompleteDelegate.Equals(h)))
                  {
                     m_aEventSinkHelpers.RemoveAt(index);
                     m_ConnectionPoint.Unadvise(tmpEventSinkHelper.m_dwCookie);
                     // The count covers helpers of every event on this provider, so the connection
                     // point stays held while any handler of any event remains.
                     if (cnt <= 1)
                     {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                        m_ConnectionPoint = null;
                        m_aEventSinkHelpers = null;
                     }
                     break;
                  }
               }
            }
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      public void add_AsyncWriteComplete(DIOPCGroupEvent_AsyncWriteCompleteEventHandler h)
      {
         System.Threading.Monitor.Enter(this);
         try
         {
            if (m_ConnectionPoint == null)
            {
               Init();
            }
            DIOPCGroupEvent_SinkHelper tmpSinkHelper = new DIOPCGroupEvent_SinkHelper();
            int cookie = 0;
            m_ConnectionPoint.Advise(tmpSinkHelper, out cookie);
            tmpSinkHelper.m_dwCookie = cookie;
            // The cookie is stored before the delegate and the helper is listed last, the same
            // order as the other add methods.
            tmpSinkHelper.m_AsyncWriteCompleteDelegate = h;
            m_aEventSinkHelpers.Add(tmpSinkHelper);
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      public void remove_AsyncWriteComplete(DIOPCGroupEvent_AsyncWriteCompleteEventHandler h)
      {
         System.Threading.Monitor.Enter(this);
         try
         {
            if (m_aEventSinkHelpers != null)
            {
               int cnt = m_aEventSinkHelpers.Count;
               for (int index = 0; index < cnt; index++)
               {
                  DIOPCGroupEvent_SinkHelper tmpEventSinkHelper = (DIOPCGroupEvent_SinkHelper)m_aEventSinkHelpers[index];
                  if ((tmpEventSinkHelper.m_AsyncWriteCompleteDelegate != null) && (tmpEventSinkHelper.m_AsyncWriteCompleteDelegate.Equals(h)))
                  {
                     m_aEventSinkHelpers.RemoveAt(index);
                     m_ConnectionPoint.Unadvise(tmpEventSinkHelper.m_dwCookie);
                     // Releasing here makes the next add of any event call Init again and obtain a
                     // fresh connection point from the stored container.
                     if (cnt <= 1)
                     {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                        m_ConnectionPoint = null;
                        m_aEventSinkHelpers = null;
                     }
                     break;
                  }
               }
            }
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      public void add_AsyncCancelComplete(DIOPCGroupEvent_AsyncCancelCompleteEventHandler h)
      {
         System.Threading.Monitor.Enter(this);
         try
         {
            if (m_ConnectionPoint == null)
            {
               Init();
            }
            DIOPCGroupEvent_SinkHelper tmpSinkHelper = new DIOPCGroupEvent_SinkHelper();
            int cookie = 0;
            m_ConnectionPoint.Advise(tmpSinkHelper, out cookie);
            tmpSinkHelper.m_dwCookie = cookie;
            // Each of the four events uses a distinct delegate field on the same helper type,
            // which lets one list serve all of them.
            tmpSinkHelper.m_AsyncCancelCompleteDelegate = h;
            m_aEventSinkHelpers.Add(tmpSinkHelper);
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      public void remove_AsyncCancelComplete(DIOPCGroupEvent_AsyncCancelCompleteEventHandler h)
      {
         System.Threading.Monitor.Enter(this);
         try
         {
            if (m_aEventSinkHelpers != null)
            {
               int cnt = m_aEventSinkHelpers.Count;
               for (int index = 0; index < cnt; index++)
               {
                  DIOPCGroupEvent_SinkHelper tmpEventSinkHelper = (DIOPCGroupEvent_SinkHelper)m_aEventSinkHelpers[index];
                  if ((tmpEventSinkHelper.m_AsyncCancelCompleteDelegate != null) && (tmpEventSinkHelper.m_AsyncCancelCompleteDelegate.Equals(h)))
                  {
                     m_aEventSinkHelpers.RemoveAt(index);
                     m_ConnectionPoint.Unadvise(tmpEventSinkHelper.m_dwCookie);
                     if (cnt <= 1)
                     {
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                        m_ConnectionPoint = null;
                        m_aEventSinkHelpers = null;
                     }
                     // Stops after the first match, like the other remove methods.
                     break;
                  }
               }
            }
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      /// <summary>
      /// The cast throws InvalidCastException if the object does not support
      /// IConnectionPointContainer. No connection point is looked up until the first handler is
      /// added.
      /// </summary>
      public DIOPCGroupEvent_EventProvider(object connectionPointContainer)
      {
         m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)connectionPointContainer);
      }

      /// <summary>
      /// Runs Finalize directly, then tells the garbage collector not to run the finalizer later,
      /// so that cleanup is not repeated.
      /// </summary>
      public void Dispose()
      {
         Finalize();
         System.GC.SuppressFinalize(this);
      }
   }

    internal sealed partial class DIOPCServerEvent_EventProvider : DIOPCServerEvent_Event, System.IDisposable
   {
      private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer = null;
      private System.Collections.ArrayList m_aEventSinkHelpers = null;
      private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint = null;

      private void Init()
      {
         // Same lazy lookup as the group provider, but for the server event interface, which has a
         // single event.
         System.Guid tmpGuid = typeof(DIOPCServerEvent).GUID;
         m_ConnectionPointContainer.FindConnectionPoint(ref tmpGuid, out m_ConnectionPoint);
         m_aEventSinkHelpers = new System.Collections.ArrayList();
      }

      public void add_ServerShutDown(DIOPCServerEvent_ServerShutDownEventHandler h)
      {
         System.Threading.Monitor.Enter(this);
         try
         {
            if (m_ConnectionPoint == null)
            {
               Init();
            }
            // One helper per ServerShutDown handler, advised separately and remembered by its
            // cookie.
            DIOPCServerEvent_SinkHelper tmpSinkHelper = new DIOPCServerEvent_SinkHelper();
            int cookie = 0;
            m_ConnectionPoint.Advise(tmpSinkHelper, out cookie);
            tmpSinkHelper.m_dwCookie = cookie;
            tmpSinkHelper.m_ServerShutDownDelegate = h;
            m_aEventSinkHelpers.Add(tmpSinkHelper);
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      public void remove_ServerShutDown(DIOPCServerEvent_ServerShutDownEventHandler h)
      {
         System.Threading.Monitor.Enter(this);
         try
         {
            if (m_aEventSinkHelpers != null)
            {
               int cnt = m_aEventSinkHelpers.Count;
               for (int index = 0; index < cnt; index++)
               {
                  DIOPCServerEvent_SinkHelper tmpEventSinkHelper = (DIOPCServerEvent_SinkHelper)m_aEventSinkHelpers[index];
                  // With only one event on this provider, every helper has this delegate set. The
                  // null check still guards against a null stored handler.
                  if ((tmpEventSinkHelper.m_ServerShutDownDelegate != null) && (tmpEventSinkHelper.m_ServerShutDownDelegate.Equals(h)))
                  {
                     m_aEventSinkHelpers.RemoveAt(index);
                     m_ConnectionPoint.Unadvise(tmpEventSinkHelper.m_dwCookie);
                     if (cnt <= 1)
                     {
                        // Reached when the last ServerShutDown handler is removed. The next add
                        // must look up the connection point again.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                        m_ConnectionPoint = null;
                        m_aEventSinkHelpers = null;
                     }
                     break;
                  }
               }
            }
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      public DIOPCServerEvent_EventProvider(object connectionPointContainer)
      {
         // Stores the container only; the connection point is looked up on the first add.
         m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)connectionPointContainer);
      }

      public void Dispose()
      {
         // Same dispose pattern as the group provider.
         Finalize();
         System.GC.SuppressFinalize(this);
      }
   }

    internal sealed partial class DIOPCGroupsEvent_EventProvider : DIOPCGroupsEvent_Event, System.IDisposable
   {
      private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer = null;
      private System.Collections.ArrayList m_aEventSinkHelpers = null;
      private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint = null;

      private void Init()
      {
         // Looks up the connection point for the groups event interface, whose only event here is
         // GlobalDataChange.
         System.Guid tmpGuid = typeof(DIOPCGroupsEvent).GUID;
         m_ConnectionPointContainer.FindConnectionPoint(ref tmpGuid, out m_ConnectionPoint);
         m_aEventSinkHelpers = new System.Collections.ArrayList();
      }

      public void add_GlobalDataChange(DIOPCGroupsEvent_GlobalDataChangeEventHandler h)
      {
         System.Threading.Monitor.Enter(this);
         try
         {
            if (m_ConnectionPoint == null)
            {
               Init();
            }
            DIOPCGroupsEvent_SinkHelper tmpSinkHelper = new DIOPCGroupsEvent_SinkHelper();
            int cookie = 0;
            // The cookie from this advise is the only way remove_GlobalDataChange can unadvise
            // this helper later.
            m_ConnectionPoint.Advise(tmpSinkHelper, out cookie);
            tmpSinkHelper.m_dwCookie = cookie;
            tmpSinkHelper.m_GlobalDataChangeDelegate = h;
            m_aEventSinkHelpers.Add(tmpSinkHelper);
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      public void remove_GlobalDataChange(DIOPCGroupsEvent_GlobalDataChangeEventHandler h)
      {
         System.Threading.Monitor.Enter(this);
         try
         {
            if (m_aEventSinkHelpers != null)
            {
               int cnt = m_aEventSinkHelpers.Count;
               for (int index = 0; index < cnt; index++)
               {
                  DIOPCGroupsEvent_SinkHelper tmpEventSinkHelper = (DIOPCGroupsEvent_SinkHelper)m_aEventSinkHelpers[index];
                  // Matches on delegate equality and takes the first helper that matches, so
                  // duplicate handlers are removed one per call.
                  if ((tmpEventSinkHelper.m_GlobalDataChangeDelegate != null) && (tmpEventSinkHelper.m_GlobalDataChangeDelegate.Equals(h)))
                  {
                     m_aEventSinkHelpers.RemoveAt(index);
                     m_ConnectionPoint.Unadvise(tmpEventSinkHelper.m_dwCookie);
                     if (cnt <= 1)
                     {
                        // Once the last GlobalDataChange handler is gone, the connection point is
                        // released and both fields return to their initial null state.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                        m_ConnectionPoint = null;
                        m_aEventSinkHelpers = null;
                     }
                     break;
                  }
               }
            }
         }
         finally
         {
            System.Threading.Monitor.Exit(this);
         }
      }

      public DIOPCGroupsEvent_EventProvider(object connectionPointContainer)
      {
         // The cast can throw, and no event connection exists until the first add.
         m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)connectionPointContainer);
      }

      public void Dispose()
      {
         // Calls Finalize, then suppresses the later finalizer run.
         Finalize();
         System.GC.SuppressFinalize(this);
      }
   }
}
