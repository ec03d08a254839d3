/*
 * Sorts arrays in place by quicksort with a middle-element pivot. The parallel path partitions and
 * then hands both halves to Parallel.Invoke, dropping to the sequential recursion once a range is
 * small. Each public entry point sorts the whole array.
 */
using System;
using System.Threading.Tasks;
using System.Runtime.CompilerServices;

namespace Statistics
{
		public class ParallelSort
		{
				public static void QuicksortSequential<T>(T[] arr) where T : IComparable<T>
				{
						QuicksortSequential(arr, 0, arr.Length - 1);
				}

				public static void QuicksortParallel<T>(T[] arr) where T : IComparable<T>
				{
						QuicksortParallel(arr, 0, arr.Length - 1);
				}

				static void QuicksortSequential<T>(T[] arr, int left, int right) where T : IComparable<T>
				{
						if (right > left) {
								int pivot = Partition(arr, left, right);
								QuicksortSequential(arr, left, pivot - 1);
								QuicksortSequential(arr, pivot + 1, right);
						}
				}

				static void QuicksortParallel<T>(T[] arr, int left, int right) where T : IComparable<T>
				{
						if (right > left) {
								// Only spawn threads if enough items to sort
								if (right - left < 2048) {
										QuicksortSequential(arr, left, right);
										return;
								}

								int pivot = Partition(arr, left, right);
								// The two halves never overlap and exclude the pivot index, so
								// they can be sorted at the same time.
								Parallel.Invoke(
										() => QuicksortParallel(arr, left, pivot - 1),
										() => QuicksortParallel(arr, pivot + 1, right));          
						}
				}

				[MethodImpl(MethodImplOptions.AggressiveInlining)]
				static void Swap<T>(T[] arr, int i, int j)
				{
						T tmp = arr [i];
						arr [i] = arr [j];
						arr [j] = tmp;
				}

				[MethodImpl(MethodImplOptions.AggressiveInlining)]
				static int Partition<T>(T[] arr, int low, int high) where T : IComparable<T>
				{
						var mid = (high + low) / 2;
						var pivotItem = arr [mid];

						// Move pivot element to start for slight speed up after
						Swap(arr, low, mid);
						// storeIndex marks the last slot holding an item smaller than the pivot,
						// so equal items end up to the pivot's right.
						int storeIndex = low;

						// Move all elements smaller than pivot to left
						for (int i = low + 1; i <= high; i++) {
								if (arr [i].CompareTo(pivotItem) < 0) {
										storeIndex++;
										Swap(arr, i, storeIndex);
								}
						}

						// Move pivot to its final place
						Swap(arr, low, storeIndex);

						return storeIndex;
				}
		}
}
