namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
    using System.Threading;

	/// <summary>
	/// Linked queue with no lock: many threads may enqueue, one thread dequeues. _currentItem is
	/// the last dequeued (or root) item; the items after it are pending.
	/// </summary>
	internal class ChainQueue<T> {

		private ChainItem _currentItem;

		public ChainQueue() {
			_currentItem = new ChainItem();
		}

		/// <summary>
		/// Shares the current item, so the new queue sees every entry enqueued after this point as
		/// well.
		/// </summary>
		public ChainQueue(ChainQueue<T> startingQueue) {
			// Important: shallow copy only this _currentItem to start a new valid queue!!! Do not copy the _currentItem.Next or the entire queue and break the invariant
			_currentItem = startingQueue._currentItem;
		}

		// Invariant: this queue has only one thread dequeueing it and multiple other 
		// threads enqueueing the queue but resolving all enqueuing attempts before the 
		// next dequeue operation.
		public void Enqueue(T entry) {
			// Enqueue also moves _currentItem forward to the new tail, which the single-dequeuer
			// rule relies on being resolved before the next Dequeue.
			_currentItem = _currentItem.SetNextEntry(entry);
		}
		public T Dequeue() {
			// Invariant: this queue has only one thread dequeueing it and multiple other 
			// threads enqueueing the queue but resolving all enqueuing attempts before the 
			// next dequeue operation.

			return _currentItem.GetNextEntry(ref _currentItem);
		}

		public bool HasDequeueItem() {
			return _currentItem.HasDequeueItem();
		}

		private class ChainItem {
			private T _item;
			private ChainItem _next;

			/// <summary>
			/// This empty constructor is called for the initial root (null) item only.
			/// </summary>
			public ChainItem() {
				return;
			}
			/// <summary>
			/// This constructor is called internally to manage enqueuing and dequeuing items.
			/// </summary>
			/// <param name="item"></param>
			private ChainItem(T item) {
				_item = item;
			}

			public ChainItem SetNextEntry(T entry) {
				return SetNextEntry(this, entry);
			}
			/// <summary>
			/// Walks from chainItem to the tail, appending with CompareExchange; a lost race
			/// retries from the item that won.
			/// </summary>
			private static ChainItem SetNextEntry(ChainItem chainItem, T entry) {
				ChainItem seenNextItem = chainItem._next;
				while (seenNextItem == null) { // Current chain item has no next chain item at this time.
					// Try setting this chain item's _next to a newly created chain item storing the given entry only if _next is still null now.
					ChainItem newChainItem = new ChainItem(entry);
					// Swaps in newChainItem only if _next is still null; returns the previous
					// _next either way.
					ChainItem actualNextItem = Interlocked.CompareExchange(ref chainItem._next, newChainItem, null);
					if (actualNextItem == null) {
						// When successful, reached end of enqueing. 
						return newChainItem; // Return the actual last item in the chain which contains the new entry.
					}
					seenNextItem = actualNextItem; // When unsuccessful, assign the actual next chain item to seenNextItem 
				}
				chainItem = seenNextItem;
				return SetNextEntry(chainItem, entry); // Continue trying at the actual next chain item of the chain.
			}
			/// <summary>
			/// Moves nextChainItem to the dequeued item, which becomes the new head whose _item is
			/// no longer read.
			/// </summary>
			public T GetNextEntry(ref ChainItem nextChainItem) {
				if (_next != null) {
					nextChainItem = _next;
					return _next._item;
				}
				return default(T); // Ensure _currentItem untouched while leaving _next null (waiting for next item to be enqueued).
			}
			public bool HasDequeueItem() {
				return _next != null;
			}
		}
    }

	internal class TransactionQueue: ChainQueue<Transaction> {
		public TransactionQueue(): base() {
			return;
		}
		public TransactionQueue(TransactionQueue startingQueue): base(startingQueue) {
			return;
		}
	}
}
