/*
 * Computes summary statistics of a 2D image. Each constructor flattens the pixels into one float
 * array: float input is copied as is in row-major order, and int input is scaled by 1/65535 column
 * by column. It then records the total, the minimum and maximum with their positions, and sorts
 * that array. From the sorted list it derives the median, mean, mean absolute deviation from the
 * median, sample variance, a background estimate, and black and white points taken at fractional
 * positions. getHistogram and getBackGround later read the same sorted array, and getBackGround's
 * iterative sky fit overwrites ImageBackgroundMean before setting AvgBrightness.
 */
using System;
using System.Linq;
using System.Drawing;
using System.Runtime.InteropServices;

namespace Statistics
{		
		// calculates the mean, median, standard deviation, mean absolute deviation,
		// and skew or an array of data.

		[ComVisible(false)]
		public class ImageStatistics
		{

				public const double BlackPointLevelDefault = 0.01f; // if blackpoint is not passed in; assumes the greyscale has been sorted
				public double Black {
						get{ return blackpoint_; }
				}
				public double BlackpointLevel {
						get{ return BlackpointLevel_; }
				}

				/// <summary>
				/// For 10,000 pixels the default white level selects sorted index 9950.
				/// </summary>
				public const double WhitePointlevelDefault = 0.995f; // if whitepoint is not passed in; assumes the greyscale has been sorted
				public double White {
						get{ return whitepoint_; }
				}
				public double WhitePointLevel {
						get{ return WhitePointLevel_; }
				}

				/// <summary>
				/// Stays zero until getBackGround is called.
				/// </summary>
				double avgbright;
				double avgdev_;
				double blackpoint_;
				/// <summary>
				/// Null until getHistogram is called.
				/// </summary>
				int[] histogram_;
				double imgbgmean_;
				double maxpixel_;
				double mean_;
				double median_;
				Point minpos;
				Point maxpos;
				double minpixel_;
				int n_;
				/// <summary>
				/// Sorted ascending once the constructor finishes; the median, the black and white
				/// points, getHistogram and estimsbg all rely on that order.
				/// </summary>
				private float[] linearPixarray;
				private double BlackpointLevel_ = BlackPointLevelDefault;
				/// <summary>
				/// A value of zero or less means estimsbg applies no upper bound.
				/// </summary>
				private double HighBad_ = -1;
				private int MaxIter_ = 50;
				private int MinSky_ = 20;
				/// <summary>
				/// Only a positive value switches on the symmetric widening of the central slice in
				/// estimsbg.
				/// </summary>
				private double ReadNoise_;
				double sigma_;
				double stddev_;
				double skew_;
				double totalflux_;
				double variance_;
				double whitepoint_;
				public double WhitePointLevel_ = WhitePointlevelDefault;

				/// <summary>
				/// A level of zero or less falls back to its default constant, so callers can pass
				/// 0 to get the defaults.
				/// </summary>
				public ImageStatistics(float[,] ImageArray, double BlackPointLevel, double WhitePointLevel)
				{
						if (BlackPointLevel > 0) {
								BlackpointLevel_ = BlackPointLevel;
						} else {
								BlackpointLevel_ = BlackPointLevelDefault;
						}

						if (WhitePointLevel > 0) {
								WhitePointLevel_ = WhitePointLevel;
						} else {
								WhitePointLevel_ = WhitePointlevelDefault;
						}

						totalflux_ = 0;
						// Starting the extremes at opposite limits lets the first pixel replace
						// both.
						maxpixel_ = Double.MinValue;
						minpixel_ = Double.MaxValue;

						int h = ImageArray.GetLength(0);
						int w = ImageArray.GetLength(1);
						n_ = h * w;
						linearPixarray = new float[n_];

						// BlockCopy copies the raw bytes of the 2D array, which C# stores
						// row-major, so idx in the loop below walks column i within row j.
						Buffer.BlockCopy(ImageArray, 0, linearPixarray, 0, n_ * sizeof(float));

						int idx = 0;
						for (int j = 0; j < h; j++) {
								for (int i = 0; i < w; i++) {
										float pixValue = linearPixarray[idx++];

										totalflux_ += pixValue;
										// The strict comparison keeps the first position found
										// among equal maxima in scan order.
										if (pixValue > maxpixel_) {
												maxpixel_ = pixValue;
												// The Point holds (row, column), not (x, y).
												maxpos = new Point(j, i);
										}

										if (pixValue < minpixel_) {
												minpixel_ = pixValue;
												minpos = new Point(j, i);
										}
								}
						}

						// The scan above must run first, because positions come from the unsorted
						// order; everything below indexes the sorted list.
						Array.Sort(linearPixarray); // .Net builtin sort.

						// An odd count takes the middle item, so 5 values give index 2; an even
						// count averages the two middle items, so [1,2,3,4] gives 2.5.
						if (n_ % 2 == 1) {
								int midpos = n_ / 2;
								median_ = linearPixarray [midpos];
						} else {
								int lpos = N / 2 - 1;
								int hpos = lpos + 1;
								median_ = (linearPixarray [lpos] + linearPixarray [hpos]) / 2.0f;
						}

						mean_ = totalflux_ / n_;

						double curmedavg = 0.0; 
						double diff = 0;
						double diffsqrd = 0;
						avgdev_ = 0.0; 
						// A single pass accumulates deviations from the mean and their squares,
						// together with absolute deviations from the median.
						for (int i = 0; i < n_; i++) {
								double value = linearPixarray[i];

								diff = value - mean_;
								curmedavg = curmedavg + diff;
								diffsqrd = diffsqrd + diff * diff;

								diff = value - median_;
								if (diff < 0) {
										avgdev_ -= diff;
								} else {
										avgdev_ += diff;
								}
						}
						avgdev_ /= n_;

						// This is the sample variance with an n−1 denominator; for a single pixel
						// it is 0/0, which gives NaN in double arithmetic.
						variance_ = diffsqrd / (n_ - 1);
						stddev_ = Math.Sqrt(variance_);
						// curmedavg is the sum of deviations from the mean, so it is near zero and
						// sigma differs from stddev only by the rounding it corrects.
						sigma_ = Math.Sqrt((diffsqrd - curmedavg * curmedavg / n_) / (n_ - 1));

						// If the median is at or below the mean, the background is 3·median −
						// 2·mean (median 100, mean 110 gives 80); otherwise it is the mean.
						if (median_ <= mean_) {
								imgbgmean_ = 3 * median_ - 2 * mean_;
						} else {
								imgbgmean_ = mean_;
						}

						// pick points in the pixel value list on which to base the adjhistogram curve
						// in calcadjhist
						blackpoint_ = linearPixarray [(int)(n_ * BlackpointLevel_)];
						// Clamping to n_ − 1 keeps a level near or equal to 1 inside the array.
						whitepoint_ = linearPixarray [Math.Min((int)(n_ * WhitePointLevel_), n_ - 1)];
						// If the points coincide, the white point moves to the largest pixel; it
						// can still equal the black point when every value from there up is the
						// same.
						if (blackpoint_ == whitepoint_) {
							whitepoint_ = linearPixarray [n_ - 1];
						}
				}


				/// <summary>
				/// Values are divided by 65535, so a 16-bit range maps to 0..1 (32768 becomes about
				/// 0.50001).
				/// </summary>
				public ImageStatistics(int[,] ImageArray, double BlackPointLevel, double WhitePointLevel)
				{
						if (BlackPointLevel > 0) {
								BlackpointLevel_ = BlackPointLevel;
						} else {
								BlackpointLevel_ = BlackPointLevelDefault;
						}

						if (WhitePointLevel > 0) {
								WhitePointLevel_ = WhitePointLevel;
						} else {
								WhitePointLevel_ = WhitePointlevelDefault;
						}

						totalflux_ = 0;
						maxpixel_ = Double.MinValue;
						minpixel_ = Double.MaxValue;

						int h = ImageArray.GetLength(0);
						int w = ImageArray.GetLength(1);
						n_ = h * w;
						linearPixarray = new float[n_];

						const float scaleValue = 1.0f / ushort.MaxValue;
						int idx = 0;
						// The fill is column by column, with row j varying fastest, and the scan
						// below uses the same order so positions stay (row, column).
						for (int i = 0; i < w; i++) {
								for (int j = 0; j < h; j++) {
										linearPixarray[idx++] = ImageArray[j, i] * scaleValue;                    
								}
						}

						idx = 0;
						for (int i = 0; i < w; i++) {
								for (int j = 0; j < h; j++) {
										float pixValue = linearPixarray[idx++];

										totalflux_ += pixValue;
										if (pixValue > maxpixel_) {
												maxpixel_ = pixValue;
												maxpos = new Point(j, i);
										}

										if (pixValue < minpixel_) {
												minpixel_ = pixValue;
												minpos = new Point(j, i);
										}
								}
						}

						Array.Sort(linearPixarray); // .Net builtin sort.

						if (n_ % 2 == 1) {
								int midpos = n_ / 2;
								median_ = linearPixarray [midpos];
						} else {
								int lpos = N / 2 - 1;
								int hpos = lpos + 1;
								median_ = (linearPixarray [lpos] + linearPixarray [hpos]) / 2.0f;
						}

						mean_ = totalflux_ / n_;

						double curmedavg = 0.0; 
						double diff = 0;
						double diffsqrd = 0;
						avgdev_ = 0.0; 
						for (int i = 0; i < n_; i++) {
								double value = linearPixarray[i];

								diff = value - mean_;
								curmedavg = curmedavg + diff;
								diffsqrd = diffsqrd + diff * diff;

								diff = value - median_;
								if (diff < 0) {
										avgdev_ -= diff;
								} else {
										avgdev_ += diff;
								}
						}
						avgdev_ /= n_;

						variance_ = diffsqrd / (n_ - 1);
						stddev_ = Math.Sqrt(variance_);
						sigma_ = Math.Sqrt((diffsqrd - curmedavg * curmedavg / n_) / (n_ - 1));

						if (median_ <= mean_) {
								imgbgmean_ = 3 * median_ - 2 * mean_;
						} else {
								imgbgmean_ = mean_;
						}

						// pick points in the pixel value list on which to base the adjhistogram curve
						// in calcadjhist
						blackpoint_ = linearPixarray [(int)(n_ * BlackpointLevel_)];
						whitepoint_ = linearPixarray [Math.Min((int)(n_ * WhitePointLevel_), n_ - 1)];
						if (blackpoint_ == whitepoint_) {
							whitepoint_ = linearPixarray [n_ - 1];
						}
				}
				public double AvgBrightness {
						get{ return avgbright; }
				}
				public double AvgDev {
						get{ return avgdev_; }
				}
				public double HighBad {
						get { return HighBad_; }
						set { HighBad_ = value; }
				}
				public int[] Histogram {
						get{ return histogram_; }
				}
				public double ImageBackgroundMean {
						get{ return imgbgmean_; }
				}
				public int MaxIter {
					get{return MaxIter_;}
					set{MaxIter_ = value; }
				}

				public double MaxPixel {
						get{ return maxpixel_; }
				}
				public double Mean {
						get{ return mean_; }
				}
				public double Median {
						get{ return median_; }
				}
				public Point MinPos {
						get { return minpos; }
				}
				public Point MaxPos {
						get { return maxpos; }
				}
				public double MinPixel {
						get{ return minpixel_; }
				}
				public int MinSky {
					get{ return MinSky_; }
					set{ MinSky_ = value; }
				}
				public int N {
						get{ return n_; }
				}
				public double ReadNoise {
					get{return ReadNoise_;}
					set{ReadNoise_=value;}
				}
				public double Sigma {
						get{ return sigma_; }
				}
				public double StdDev {
						get{ return stddev_; }
				}

				
				public double TotalFlux {
						get{ return totalflux_; }
				}
				public double Variance {
						get{ return variance_; }
				}

				/// <summary>
				/// MemberwiseClone copies references, so the copy shares linearPixarray and
				/// histogram_ with the original.
				/// </summary>
				public ImageStatistics Copy()
				{
						return (ImageStatistics)this.MemberwiseClone();
				}

				/// <summary>
				/// The return value of estimsbg is discarded, and imgbgmean_ changes only when the
				/// fit succeeds; after a failure AvgBrightness divides by the constructor's
				/// background estimate.
				/// </summary>
				public void getBackGround()
				{
						estimsbg(linearPixarray, MaxIter, HighBad_, ReadNoise_,
						         MinSky_);
						avgbright = totalflux_ / imgbgmean_;
				}

				/// <summary>
				/// 4096 bins cover 0..1: pixel 0.5 lands in bin (int)(0.5·4095) = 2047, and
				/// negative values fall into bin 0.
				/// </summary>
				public void getHistogram()
				{
						histogram_ = new int[4096];
						float steps = histogram_.Length - 1;
						float[] pixels = (float[])linearPixarray.Clone();   // the statistics and their copies share linearPixarray
						float max = pixels.Max();
						// Scaling happens only when some value exceeds 1, so the largest pixel
						// then maps to the last bin, while data already within 0..1 keeps its
						// absolute bin positions.
						if (max > 1.0f) {
								max = 1.0f / max;
								for (int i = 0; i < pixels.Length; i++) {
										pixels [i] *= max;
								}
						}

						foreach (float pixval in pixels) {
								histogram_ [(int)(Math.Max(pixval, 0) * steps)]++;
						}
				}

				/// <summary>
				/// Fits a sky level to a sorted sample by repeated clipping. It starts from the
				/// sample median and a symmetric window, then on each pass recomputes the window
				/// from sky2, moves the low and high edges and updates running sums of deviations
				/// from oldsky. The mean and sigma are then recomputed and sky2 is stepped toward a
				/// mode estimate. It returns −1 with skew_ 0 when too few values remain or MaxIter
				/// is exceeded.
				/// </summary>
				private double estimsbg(float[] sky, int MaxIter, double HighBad, double ReadNoise, int MinSky)
				{
						double oldsky = 0;
						double sky2 = -1.0;
						int n = sky.Length;

						// too few data points.
						if (n < MinSky) {
								skew_ = 0;
								return -1.0;
						}

						int last = n - 1;
						// This is the median of the whole sorted sample; for n = 4 it averages
						// indices 1 and 2.
						oldsky = 0.5 * sky [(n - 1) / 2] + 0.5 * sky [n / 2];
						// With min 10, median 50 and max 200, the half-width is 40, so the window
						// is 10..90.
						double delta = Math.Min((oldsky - sky [0]), (sky [n - 1] - oldsky));
						if (HighBad > 0) {
								delta = Math.Min(delta, (HighBad - oldsky));
						}

						double high = 0;
						high = oldsky + delta;
						// From here delta holds the window's lower bound rather than the
						// half-width.
						delta = oldsky - delta;

						int first = -1;
						int last_ = 0;
						// Because sky is sorted, first and last_ bound one contiguous run.
						for (int i = 0; i <= n - 1; i++) {
								double curgrey = sky [i];
								if (curgrey <= high && curgrey >= delta) {
										if (first < 0) {
												first = i;
										}
										last_ = i;
								}
						}
						int middle = last_ - first + 1;
						if (middle == 0) {
								skew_ = 0;
								sky = null;
								return -1.0;
						}

						// Deviations are kept relative to oldsky so the squared sums stay small.
						double[] subsky = new double[middle];
						for (int i = 0; i <= middle - 1; i++) {
								subsky [i] = sky [first + i] - oldsky;
						}

						double sumsub = 0.0;
						double sumsubsqrd = 0.0;
						foreach (double item in subsky) {
								sumsub += item;
								sumsubsqrd += item * item;
						}

						int subhighedge = last_;
						// The low edge is exclusive and the high edge inclusive, so the count is
						// subhighedge − subloedge; first 3 and last_ 12 give 10.
						int subloedge = first - 1;
						double median = 0.5 * sky [(subloedge + subhighedge + 1) / 2] + 0.5 * sky [((subloedge + subhighedge) / 2 + 1)];
						double avg = sumsub / (subhighedge - subloedge);
						double sigma = Math.Sqrt(sumsubsqrd / (subhighedge - subloedge) - Math.Pow(avg, 2));
						avg = avg + oldsky;
						// When oldsky < avg the estimate is 3·oldsky − 2·avg (50 and 55 give 40).
						if (oldsky < avg) {
								sky2 = 3 * oldsky - 2 * avg;
						} else {
								sky2 = avg;
						}
						int iteration = 0;
						double width = 1.0;
						double oldwidth = 0.0;
						bool done = false;
						int newsled = 0;
						int newsrad = 0;
						bool lowEdgeFound;
						bool highEdgeFound;
						bool highSearchDone;

						// A pass repeats only while at least one edge moved, since done is set
						// only when an edge changes.
						do {
								iteration++;
								if (iteration > MaxIter) {
										sigma = -1;
										skew_ = 0.0;
										sky = null;
										return -1.0;
								}

								if (subhighedge - subloedge < MinSky) {
										sigma = -1;
										skew_ = 0;
										sky = null;
										return -1.0;
								}

								// The clip factor grows with log10 of the count and is at least 2:
								// a count of 100 gives about 2.81, and 1000 gives about 3.46.
								double cut = Math.Log10(subhighedge - subloedge);
								cut = Math.Max(2, ((-0.1042 * cut + 1.1695) * cut + 0.8895));
								// Half the gap between mean and sky2 is added, so the window
								// widens while they disagree.
								double limit = cut * sigma + 0.5 * Math.Abs(avg - sky2);

								delta = sky2 - limit;
								high = sky2 + limit;
								done = false;

								// Remove the portion of the sample around the new sky value that is no longer
								// included in the fit.
								newsled = subloedge;
								// If the value above the low edge is still at or above the new
								// lower bound, the edge steps down (step −1) to take in values;
								// otherwise it steps up to drop them.
								bool condition1 = (sky [newsled + 1] >= delta);
								lowEdgeFound = newsled == -1 && condition1;
								if (!lowEdgeFound) {
										lowEdgeFound = sky [Math.Max(newsled, 0)] < delta && condition1;
								}

								if (!lowEdgeFound) {
										int step = 1 - 2 * (condition1 ? 1 : 0);
										do {
												// increment newsled
												newsled = newsled + step;
												lowEdgeFound = newsled == -1 || newsled == last;
												if (!lowEdgeFound) {
														lowEdgeFound = sky [newsled] <= delta && sky [newsled + 1] >= delta;
												}
										} while (lowEdgeFound == false);

										// The slice between the old and new edges goes to
										// IDL.SkySub, and its totals are added to the running sums
										// when step is −1 and subtracted when step is +1.
										if (condition1) {
												subsky = IDL.SkySub(sky, newsled + 1, subloedge, (float)oldsky);
										} else {
												subsky = IDL.SkySub(sky, subloedge + 1, newsled, (float)oldsky);
										}

										sumsub = sumsub - step * IDL.Total(subsky);
										sumsubsqrd = sumsubsqrd - step * IDL.TotalSqrd(subsky);
										done = true;
										subloedge = newsled;
								}

								//  Remove the portion of the sample around the new sky value that is
								//  no longer included in the fit.

								newsrad = subhighedge;
								// If the top kept value is still within the upper bound, the edge
								// steps up (step +1); otherwise it steps down.
								bool condition2 = (sky [subhighedge] <= high);
								highEdgeFound = subhighedge == last && condition2;
								if (!highEdgeFound) {
										highEdgeFound = condition2 && sky [Math.Min(subhighedge + 1, last)] > high;
								}

								if (!highEdgeFound) {
										int step = -1 + 2 * (condition2 ? 1 : 0);
										do {
												newsrad = newsrad + step;
												highSearchDone = newsrad == last || newsrad == -1;
												if (!highSearchDone) {
														highSearchDone = sky [newsrad] <= high && sky [newsrad + 1] >= high;
												}
										} while (highSearchDone == false);

										if (condition2) {
												subsky = IDL.SkySub(sky, subhighedge + 1, newsrad, oldsky);
										} else {
												subsky = IDL.SkySub(sky, newsrad + 1, subhighedge, oldsky);
										}

										// The sign is the reverse of the low edge, so a high edge
										// moving up adds the slice's totals.
										sumsub = sumsub + step * IDL.Total(subsky);
										sumsubsqrd = sumsubsqrd + step * IDL.TotalSqrd(subsky);

										subhighedge = newsrad;
										done = true;
								}

								// n now counts the kept values rather than the array length.
								n = subhighedge - subloedge;
								if (n < MinSky) {
										sigma = -1;
										skew_ = 0;
										return -1.0;
								}

								avg = sumsub / n;
								sigma = Math.Sqrt(Math.Max(sumsubsqrd / n - Math.Pow(avg, 2), 0));
								avg = avg + oldsky;
								// For edges 9 and 109 the centre is 59.5 and delt_ is 10.25, so
								// the central slice is indices 49 to 70.
								double midpt = ((subloedge + 1 + subhighedge) / 2.0);
								double delt_ = Math.Round(0.20 * (subhighedge - subloedge)) / 2.0 + 0.25;
								int ledge = (int)Math.Round((midpt - delt_));
								int redge = (int)Math.Round((midpt + delt_));

								// If readnoise is nonzero might need to cut out more symmetrically.  The above
								// is set to truncate the save pixels range predictably.  If the values computed
								// above (avg, sigma, etc.) are changing between first and second iterations then
								// check if the skew might be a problem.  This modifies the truncation above by
								// moving in on whichever side has consistently smaller change.
								if (ReadNoise > 0) {
										int lp = (int)Math.Round((midpt - 0.25));
										int rp = (int)Math.Round((midpt + 0.25));

										// Both sides widen one step at a time while either side's
										// spread from the centre stays below cut, bounded by 0 and
										// the kept count.
										while (ledge > 0 && redge < (n - 1) && (sky [lp] - sky [ledge] < cut || sky [redge] - sky [rp] < cut)) {
												ledge--;
												redge++;
										}
								}

								// The central value is the average of sky[ledge..redge], read
								// through IDL.SkySub with zero offset.
								median = IDL.Total(IDL.SkySub(sky, ledge, redge, 0)) / (redge - ledge + 1);

								double dif = 0.0;
								// This reuses the 3·median − 2·mean estimate, expressed as a
								// correction to sky2.
								if (median < avg) {
										dif = 3 * median - 2 * avg - sky2;
								} else {
										dif = avg - sky2;
								}

								//  If the change has switched signs from the last change, reduce the
								//  increment by a factor of 2.
								if (dif * oldwidth < 0) {
										width = 0.5 * width;
								}
								sky2 = sky2 + width * dif;
								oldwidth = dif;
						} while (done == true);

						// The divisor is floored at 1: avg 105, sky2 100 and sigma 0.5 give a skew
						// of 5.
						skew_ = (avg - sky2) / Math.Max(1, sigma);
						n = subhighedge - subloedge;
						sky = null;
						// Only this success path writes the fitted level to imgbgmean_.
						imgbgmean_ = sky2;
						return sky2;
				}
		}
}
