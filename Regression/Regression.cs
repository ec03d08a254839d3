using System;
using System.Collections;
using Microsoft.VisualBasic.CompilerServices;

namespace Regression
{
    public class Regression
    {
        public Regression()
        {
        }
        public static void LinearRegression(ArrayList points, ref double b, ref double c)
        {
            int count = points.Count;
            if (count >= 2)
            {
                double[] array = new double[count - 1 + 1];
                double[] array2 = new double[count - 1 + 1];
                int num = count - 1;
                for (int i = 0; i <= num; i++)
                {
                    object item = points[i];
                    array[i] = Conversions.ToDouble(NewLateBinding.LateIndexGet(item, new object[] { 0 }, null));
                    array2[i] = Conversions.ToDouble(NewLateBinding.LateIndexGet(item, new object[] { 1 }, null));
                }
                LinearRegression(array, array2, ref b, ref c);
            }
        }
        public static void LinearRegression(double[,] points, ref double b, ref double c)
        {
            int length = points.GetLength(0);
            if (length >= 2)
            {
                double[] array = (double[]) Array.CreateInstance(typeof(double), length);
                double[] array2 = (double[]) Array.CreateInstance(typeof(double), length);
                int num = length - 1;
                for (int i = 0; i <= num; i++)
                {
                    array[i] = points[i, 0];
                    array2[i] = points[i, 1];
                }
                LinearRegression(array, array2, ref b, ref c);
            }
        }
        public static void LinearRegression(double[] x, double[] y, ref double b, ref double c)
        {
            int num = x.Length;
            if (num >= 2)
            {
                double num2 = 0.0;
                double num3 = 0.0;
                int num4 = num - 1;
                int i;
                for (i = 0; i <= num4; i++)
                {
                    checked
                    {
                        num2 += x[i];
                        num3 += y[i];
                    }
                }
                num2 /= (double)num;
                num3 /= (double)num;
                double num5 = 0.0;
                double num6 = 0.0;
                num4 = num - 1;
                for (i = 0; i <= num4; i++)
                {
                    checked
                    {
                        num5 += (x[i] - num2) * (y[i] - num3);
                        num6 += Math.Pow(x[i] - num2, 2.0);
                    }
                }
                if (!(num6 < 1E-16))
                {
                    c = num5 / num6;
                    b = num3 - c * num2;
                }
            }
        }

        public static void ParabelRegression(double[,] table1, ref double a, ref double b, ref double c, ref double xs, ref double ys)
        {
            int length = table1.GetLength(0);
            double num = 0.0;
            double num2 = 0.0;
            double num3 = 0.0;
            double num4 = 0.0;
            double num5 = 0.0;
            double num6 = 0.0;
            double num7 = 0.0;
            int num8 = length - 1;
            int i;
            for (i = 0; i <= num8; i++)
            {
                checked
                {
                    double num9 = table1[i, 0];
                    double num10 = table1[i, 1];
                    num += num9;
                    num2 += num10;
                    num3 += num9 * num10;
                    num4 += num9 * num9;
                    num7 += num9 * num9 * num10;
                    num5 += num9 * num9 * num9;
                    num6 += num9 * num9 * num9 * num9;
                }
            }
            double[,] array2 = new double[,]
            {
                {
                    (double)length,
                    num,
                    num4
                },
                {
                    num,
                    num4,
                    num5
                },

                {
                    num4,
                    num5,
                    num6
                }
            };
            checked
            {
                double num17 = Determinant3(array2);
                array2[0, 0] = num2;
                array2[0, 1] = num3;
                array2[0, 2] = num7;
                array2[1, 0] = num;
                array2[1, 1] = num4;
                array2[1, 2] = num5;
                array2[2, 0] = num4;
                array2[2, 1] = num5;
                array2[2, 2] = num6;
                double num18 = Determinant3(array2);
                array2[0, 0] = (double)length;
                array2[0, 1] = num;
                array2[0, 2] = num4;

                array2[1, 0] = num2;
                array2[1, 1] = num3;
                array2[1, 2] = num7;
                array2[2, 0] = num4;
                array2[2, 1] = num5;
                array2[2, 2] = num6;
                double num19 = Determinant3(array2);
                array2[0, 0] = (double)length;
                array2[0, 1] = num;
                array2[0, 2] = num4;
                array2[1, 0] = num;
                array2[1, 1] = num4;
                array2[1, 2] = num5;
                array2[2, 0] = num2;
                array2[2, 1] = num3;
                array2[2, 2] = num7;
                double num20 = Determinant3(array2);
                a = num20 / num17;
                b = num19 / num17;
                c = num18 / num17;
                ys = (4.0 * a * c - Math.Pow(b, 2.0)) / (4.0 * a);
                xs = -b / (2.0 * a);
            }

        }

        public static double Determinant3(double[,] mat)
        {
            return mat[0, 0] * mat[1, 1] * mat[2, 2] + mat[0, 1] * mat[1, 2] * mat[2, 0] + mat[0, 2] * mat[1, 0] * mat[2, 1] - mat[2, 0] * mat[1, 1] * mat[0, 2] - mat[2, 1] * mat[1, 2] * mat[0, 0] - mat[2, 2] * mat[1, 0] * mat[0, 1];
        }
    }
}
