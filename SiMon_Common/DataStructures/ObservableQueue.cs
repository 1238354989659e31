/*
 * A Queue<T> that raises CollectionChanged and a Count PropertyChanged on each enqueue and
 * dequeue, so observers can react to queue changes. Enqueue, Dequeue and TryDequeue hide the base
 * members with new rather than overriding them. Calls made through a plain Queue<T> reference
 * therefore reach the base methods and raise no events. TryDequeue routes through Dequeue, so
 * every removal made through this class is announced the same way.
 */
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.DataStructures
{
   public class ObservableQueue<T> : Queue<T>, INotifyPropertyChanged, INotifyCollectionChanged
   {
      public event NotifyCollectionChangedEventHandler? CollectionChanged;
      public event PropertyChangedEventHandler? PropertyChanged;

      /// <summary>
      /// Guards only the base Enqueue and Dequeue calls made here; other inherited Queue&lt;T&gt;
      /// members do not take it.
      /// </summary>
      private readonly object _Lock = new();

      public ObservableQueue() : base()
      {
      }

      public ObservableQueue( IEnumerable<T> collection ) : base( collection )
      {
      }

      public ObservableQueue( int capacity ) : base( capacity )
      {
      }

      /// <summary>
      /// Returns the item it was given so the call can be used inline or chained.
      /// </summary>
      public virtual new T Enqueue( T item )
      {
         lock (_Lock)
         {
            base.Enqueue( item );
         }

         OnCollectionChanged( NotifyCollectionChangedAction.Add, item );
         return item;
      }

      /// <summary>
      /// On an empty queue base.Dequeue throws InvalidOperationException before any event is
      /// raised.
      /// </summary>
      public virtual new T Dequeue()
      {
         lock (_Lock)
         {
            var item = base.Dequeue();

            OnCollectionChanged( NotifyCollectionChangedAction.Remove, item );
            return item;
         }
      }

      /// <summary>
      /// On an empty queue this returns false with result left at default instead of throwing;
      /// otherwise the item comes from Dequeue, so the removal is still announced.
      /// </summary>
      public virtual new bool TryDequeue( [MaybeNullWhen( false )] out T result )
      {
         result = default;
         if (Count == 0)
            return false;

         result = Dequeue();
         return true;
      }

      protected virtual void OnCollectionChanged( NotifyCollectionChangedAction action, T item )
      {
         // The event reports the last index for an added non-null item, index 0 for a removed one,
         // and -1 for a null one. Count is announced after every change.
         CollectionChanged?.Invoke( this, new NotifyCollectionChangedEventArgs( action, item, item == null ? -1 : ( action == NotifyCollectionChangedAction.Add ? Count - 1 : 0 ) ) );
         OnPropertyChanged( "Count" );
      }

      protected virtual void OnPropertyChanged( string propertyName )
      {
         PropertyChanged?.Invoke( this, new PropertyChangedEventArgs( propertyName ) );
      }
   }
}
