/*
 * Computes the objective value and its analytic gradient for fitting two-dimensional Gaussian and
 * Moffat profiles on a constant background to a grid of pixel values, in the (p, ref f, grad, obj)
 * callback shape used by a gradient-driven optimizer. Each method unpacks obj as an object array
 * holding the pixel grid, the x coordinates and the y coordinates. The compound methods also read
 * an int pair giving a component code and the spot count. Each method clears f and grad, walks
 * every (x, y) cell, evaluates the model there, and adds that cell's share to f and to each
 * gradient slot, so both results are sums over the grid. The parameter count, or the component
 * code, chooses between a round form and a rotated elliptical form; any other value leaves f at 0
 * and grad all zero. The costs are squared residuals (unweighted, divided by the pixel value, or
 * divided by its square root) or the likelihood form 2m − 2d·ln m.
 */
using MathNet.Numerics.LinearAlgebra;
using MathNet.Numerics.LinearAlgebra.Double;
using System;
using MathNet.Numerics;

namespace MyFITS
{
    /// <summary>
    /// 拟合算法用目标函数数学模型库
    /// </summary>
    public partial class MyMath
    {
        /// <summary>
        /// 二维高斯拟合算法目标函数（复合）
        /// </summary>
        /// <param name="p">目标函数的参数组</param>
        /// <param name="f">目标函数估计值</param>
        /// <param name="grad">拟合参数梯度估计值</param>
        /// <param name="obj">目标函数其余参数</param>
        public static void alglib_Gauss_2d_LM_LS_ROBUST_grad_compound(double[] p, ref double f, double[] grad, object obj)
        {
            // Resets both outputs because every later step only adds into f and grad; without
            // this, values from the previous optimizer call would carry over into the sums.
            f = 0;
            for (int n = 0; n < grad.Length; n++) grad[n] = 0;
            // Per-pixel scratch holding each spot's derivative factors, sized like grad so that
            // spot k's factors sit at the same offsets (startpoint) as its gradient slots. Every
            // spot slot is rewritten in the spot loop before it is read, and the final background
            // slot is never used.
            double[] exp_nomial = new double[grad.Length];

            double[,] data;
            double[] X;
            double[] Y;
            // obj must be an object array whose [0] is the pixel grid indexed [x index, y index],
            // [1] the x coordinates and [2] the y coordinates, with the grid at least X.Length by
            // Y.Length. Any other shape throws an InvalidCastException or an
            // IndexOutOfRangeException.
            data = (double[,])((object[])obj)[0];   //灰度值
            X = (double[])((object[])obj)[1];       //x轴坐标
            Y = (double[])((object[])obj)[2];       //y轴坐标

            // component is the per-spot parameter count plus one (5 for round spots, 7 for rotated
            // ones), and Num is the number of spots. Spot k starts at k*(component-1) and the
            // shared background is the last entry of p; for example, Num = 2 with component 5 uses
            // p[0..3], p[4..7] and background p[8].
            int component = ((int[])((object[])obj)[3])[0];
            int Num = ((int[])((object[])obj)[3])[1];
            int startpoint;

            // The model at a pixel is background + Σ amp_k·exp(−r_k²/(2·cr_k²)), where r_k is the
            // distance from spot k's centre.
            if (component == 5)   //不含水平与竖直方向的倾角
            {
                double[] cr_2_min = new double[Num];
                double[] amp_2 = new double[Num];
                double[] cr_2 = new double[Num];
                double[] num_commom = new double[Num];
                double[] num_commom_2 = new double[Num];
                double Tmp_x;
                double Tmp_y;
                double Tmp_Xi_Xperi;
                double Tmp_xy_sum;
                double exp;
                double chisq;

                double[] xi;

                //每个衍射斑个数的顺序:[0]amp [1]xcenter [2]ycenter [3]cr
                for (int i = 0; i < Num; i++)
                {
                    // Hoists the per-spot constants out of the pixel loops: cr² for the centre
                    // derivatives, 2cr² for the exponent and cr³ for the width derivative.
                    // num_commom holds 2·x_k so that num_commom − 2x gives 2(x_k − x) later.
                    startpoint = i * (component - 1);
                    cr_2_min[i] = p[startpoint + 3] * p[startpoint + 3];
                    amp_2[i] = 2 * cr_2_min[i];
                    cr_2[i] = cr_2_min[i] * p[startpoint + 3];
                    num_commom[i] = 2 * p[startpoint + 1];
                    num_commom_2[i] = 2 * p[startpoint + 2];
                }

                // xi caches (x_k − X[i])² for every spot once per row, because it does not change
                // across the y index.
                xi = new double[Num];
                for (int i = 0; i < X.Length; i++)
                {
                    for (int j = 0; j < Num; j++)
                    {
                        startpoint = j * (component - 1);
                        xi[j] = p[startpoint + 1] - X[i];
                        xi[j] *= xi[j];
                    }
                    for (int j = 0; j < Y.Length; j++)
                    {
                        double tmp_ns;
                        // The pixel weight is √d, floored to 1 when d < 1, so zero or negative
                        // pixels cause no division by zero and no NaN from Math.Sqrt. For example
                        // d = 9 gives 3 and d = 0.4 gives 1.
                        if (data[i, j] < 1) tmp_ns = 1;
                        else tmp_ns = Math.Sqrt(data[i, j]);
                        exp = 0;
                        for (int k = 0; k < Num; k++)
                        {
                            startpoint = k * (component - 1);

                            Tmp_x = p[startpoint + 2] - Y[j];
                            // With x_k − x = 1, y_k − y = 1 and cr = 1: Tmp_xy_sum = 2, amp_2 = 2,
                            // and chisq = e^−1 ≈ 0.368.
                            Tmp_xy_sum = xi[k] + (Tmp_x * Tmp_x);

                            Tmp_Xi_Xperi = -Tmp_xy_sum / amp_2[k];
                            chisq = Math.Exp(Tmp_Xi_Xperi);
                            exp += p[startpoint] * chisq;        //每个衍射斑的指数项 amp_k*e^(-((x-x_k)^2+(y-y_k)^2)/(2*(cr_k)^2))

                            exp_nomial[startpoint] = chisq;         //每个衍射斑的指数项 e^(-((x-x_k)^2+(y-y_k)^2)/(2*(cr_k)^2))

                            // num_commom[k] − 2X[i] equals 2(x_k − x), so this slot holds
                            // 2·∂model/∂x_k. That is why the accumulation below adds it without
                            // another factor of 2, unlike the amplitude and width slots.
                            exp_nomial[startpoint + 1] = -(num_commom[k] - 2 * X[i]) / cr_2_min[k] * p[startpoint] * chisq; //distance项关于'x'的偏导数

                            exp_nomial[startpoint + 2] = -(num_commom_2[k] - 2 * Y[j]) / cr_2_min[k] * p[startpoint] * chisq;  //distance项关于'y'的偏导数

                            // cr_2 is cr³, so this slot is ∂model/∂cr_k = amp·exp·r²/cr³; the
                            // factor 2 from differentiating the square is applied when it is added
                            // to grad.
                            exp_nomial[startpoint + 3] = Tmp_xy_sum / cr_2[k] * p[startpoint] * chisq;  //每个衍射斑中心距离数据中心的距离项 ((xk-x0)^2+(yk-y0)^2)*amp_k*e^(-((x-x0)^2+(y-y0)^2)/(2*(cr_k)^2))
                        }

                        // The residual is model minus pixel value. Each pixel adds
                        // residual²/weight, so a residual of 3 with weight 3 adds 3 to f.
                        double POISSON = p[p.Length - 1] - data[i, j] + exp;
                        f += (POISSON * POISSON) / tmp_ns;

                        // The model depends on the background with slope 1, so the background slot
                        // gets 2·residual/weight from every pixel.
                        grad[grad.Length - 1] += (2 * POISSON) / tmp_ns;

                        // This loop runs only after the spot loop, because every gradient term
                        // needs the residual, and the residual needs the sum over all spots.
                        for (int k = 0; k < Num; k++)
                        {
                            startpoint = k * (component - 1);
                            grad[startpoint] += 2 * exp_nomial[startpoint] * POISSON / tmp_ns;   //针对指数项 amp_k的梯度
                            grad[startpoint + 1] += exp_nomial[startpoint + 1] * POISSON / tmp_ns;  //针对distance项 distance_k的梯度
                            grad[startpoint + 2] += exp_nomial[startpoint + 2] * POISSON / tmp_ns;  //针对distance项 distance_k的梯度
                            grad[startpoint + 3] += 2 * exp_nomial[startpoint + 3] * POISSON / tmp_ns;  //针对中心距离项 distance_k的梯度

                        }
                    }
                }

            }
            else if (component == 7)
            {
                // Rotated elliptical spots, six parameters each starting at 6k: amp, x centre, y
                // centre, angle phi in radians (fed to Math.Cos and Math.Sin), width along the
                // rotated first axis, and width along the second axis.
                double[] cos_mul = new double[Num];    //cos(phi)
                double[] sin_mul = new double[Num];    //sin(phi)
                double[] cr_2_x = new double[Num];    //cr_x 的平方
                double[] cr_2_x_mul = new double[Num]; //cr_x 的平方乘以2
                double[] cr_2_y = new double[Num];    //cr_y 的平方
                double[] cr_2_y_mul = new double[Num]; //cr_y 的平方乘以2
                double[] cr_2_x_mul_3 = new double[Num];//cr_x 的立方
                double[] cr_2_y_mul_3 = new double[Num];//cr_y 的立方


                double Tmp_x, Tmp_XX, Tmp_XX_sin, Tmp_XX_cos;
                double Tmp_y, Tmp_YY, Tmp_YY_sin, Tmp_YY_cos;
                double Tmp_xy_sum, Tmp_xy_sub;
                double exp, exp_sum;
                double chisq;
                double poisson2;

                // Trigonometric values and width powers depend only on p, so they are computed
                // once per call instead of once per pixel.
                for (int i = 0; i < Num; i++)
                {
                    startpoint = i * (component - 1);
                    cos_mul[i] = Math.Cos(p[startpoint + 3]);
                    sin_mul[i] = Math.Sin(p[startpoint + 3]);
                    cr_2_x[i] = p[startpoint + 4] * p[startpoint + 4];
                    cr_2_x_mul[i] = cr_2_x[i] * 2;
                    cr_2_y[i] = p[startpoint + 5] * p[startpoint + 5];
                    cr_2_y_mul[i] = cr_2_y[i] * 2;
                    cr_2_x_mul_3[i] = cr_2_x[i] * p[startpoint + 4];
                    cr_2_y_mul_3[i] = cr_2_y[i] * p[startpoint + 5];
                }

                for (int i = 0; i < X.Length; i++)
                {

                    for (int j = 0; j < Y.Length; j++)
                    {
                        exp_sum = 0;
                        double tmp_ns;
                        if (data[i, j] < 1) tmp_ns = 1;
                        else tmp_ns = Math.Sqrt(data[i, j]);
                        for (int k = 0; k < Num; k++)
                        {
                            startpoint = k * (component - 1);

                            // Rotates the offset from the spot centre: Tmp_XX_cos = cosφ·(x_k − x)
                            // + sinφ·(y_k − y) and Tmp_YY_sin = cosφ·(y_k − y) − sinφ·(x_k − x).
                            // With φ = 0 these reduce to the plain offsets and the exponent
                            // becomes the axis-aligned Gaussian.
                            Tmp_x = p[startpoint + 1] - X[i];
                            Tmp_XX = cos_mul[k] * Tmp_x;
                            Tmp_XX_sin = sin_mul[k] * Tmp_x;
                            Tmp_y = p[startpoint + 2] - Y[j];
                            Tmp_YY = sin_mul[k] * Tmp_y;
                            Tmp_XX_cos = Tmp_XX + Tmp_YY;
                            Tmp_YY_cos = cos_mul[k] * Tmp_y;
                            Tmp_YY_sin = Tmp_YY_cos - Tmp_XX_sin;
                            Tmp_xy_sum = Tmp_XX_cos * Tmp_XX_cos;
                            Tmp_xy_sub = Tmp_YY_sin * Tmp_YY_sin;
                            // Exponent −U²/(2cr_x²) − V²/(2cr_y²), where U and V are the two
                            // rotated offsets; equal widths make it independent of phi.
                            exp = (((-Tmp_xy_sum) / cr_2_x_mul[k]) - (Tmp_xy_sub / cr_2_y_mul[k]));
                            chisq = Math.Exp(exp);

                            // Slot 0 already holds twice the exponential, so the amplitude update
                            // below adds it without an extra factor of 2, unlike the round branch.
                            exp_nomial[startpoint] = 2 * chisq;   //每个衍射斑的指数项的2倍
                            exp_sum += p[startpoint] * Math.Exp(exp); //所有衍射斑的 amp_k*指数项 之和

                            // The x, y and phi slots hold the negative of ∂exponent/∂parameter
                            // times 2·amp·exp (for x: ∂U/∂x_k = cosφ and ∂V/∂x_k = −sinφ). The
                            // accumulation below negates them to get twice the model derivative.
                            exp_nomial[startpoint + 1] = ((cos_mul[k] * Tmp_XX_cos / cr_2_x[k] - sin_mul[k] * Tmp_YY_sin / cr_2_y[k]) * 2 * p[startpoint] * chisq); //针对x0的gradient项

                            exp_nomial[startpoint + 2] = ((cos_mul[k] * Tmp_YY_sin / cr_2_y[k] + sin_mul[k] * Tmp_XX_cos / cr_2_x[k]) * 2 * p[startpoint] * chisq);     //针对y0的gradient项

                            // For phi, ∂U/∂φ = V and ∂V/∂φ = −U, which gives U·V·(1/cr_x² −
                            // 1/cr_y²). This is zero when the two widths are equal.
                            exp_nomial[startpoint + 3] = ((Tmp_XX_cos * Tmp_YY_sin / cr_2_x[k] - Tmp_XX_cos * Tmp_YY_sin / cr_2_y[k]) * 2 * p[startpoint] * chisq);   //针对phi的gradient项

                            // cr_2_x_mul_3 is cr_x³. The width derivative of the exponent is
                            // +U²/cr_x³, so this slot is positive and is added to grad without
                            // negation.
                            exp_nomial[startpoint + 4] = (Tmp_xy_sum / cr_2_x_mul_3[k] * 2 * p[startpoint] * chisq); //中心距离项关于第一个scale (cr_x)的偏导数

                            exp_nomial[startpoint + 5] = (Tmp_xy_sub / cr_2_y_mul_3[k] * 2 * p[startpoint] * chisq); //中心距离项关于第二个scale (cr_y)的偏导数

                        }

                        poisson2 = 2 * exp_sum;
                        // The residual uses the full sum over all spots plus the background
                        // p[p.Length − 1], so this step must follow the spot loop.
                        double POISSON = p[p.Length - 1] - data[i, j] + exp_sum;
                        f += POISSON * POISSON / tmp_ns;

                        // Background slot, with slope 1 in the model: 2·residual/weight per pixel.
                        grad[grad.Length - 1] += (2 * POISSON) / tmp_ns;

                        for (int k = 0; k < Num; k++)
                        {
                            // The per-spot offset must match the one used when exp_nomial was
                            // filled in the loop above, or the factors would land in the wrong
                            // gradient slots.
                            startpoint = k * (component - 1);
                            //针对指数项 amp_k的梯度
                            grad[startpoint] += exp_nomial[startpoint] * POISSON / tmp_ns;

                            //针对x0,y0和phi的梯度
                            grad[startpoint + 1] += (-exp_nomial[startpoint + 1]) * POISSON / tmp_ns;
                            // Negation turns the stored factor back into 2·∂model/∂y_k, as
                            // described for the x slot.
                            grad[startpoint + 2] += (-exp_nomial[startpoint + 2]) * POISSON / tmp_ns;
                            // Same sign handling for the angle.
                            grad[startpoint + 3] += (-exp_nomial[startpoint + 3]) * POISSON / tmp_ns;

                            //针对中心距离项 distance_k的两个gradient
                            grad[startpoint + 4] += POISSON * exp_nomial[startpoint + 4] / tmp_ns;
                            // Width slots need no sign change; each adds residual·2·∂model/∂width
                            // / weight.
                            grad[startpoint + 5] += POISSON * exp_nomial[startpoint + 5] / tmp_ns;
                        }
                    }
                }
            }
        }



        /// <summary>
        /// 二维高斯拟合算法目标函数（C统计）
        /// </summary>
        /// <param name="p">目标函数的参数组</param>
        /// <param name="f">目标函数估计值</param>
        /// <param name="grad">拟合参数梯度估计值</param>
        /// <param name="obj">目标函数其余参数</param>
        public static void alglib_Gauss_2d_LM_LS_CSTAT_grad(double[] p, ref double f, double[] grad, object obj)
        {
            // Clears the outputs because every branch below only adds into f and grad.
            f = 0;
            for (int n = 0; n < grad.Length; n++) grad[n] = 0;

            double[,] data;
            double[] X;
            double[] Y;

            // Same obj layout as the compound methods, but without the int pair: only the grid, x
            // coordinates and y coordinates are read.
            data = (double[,])((object[])obj)[0];   //灰度值
            X = (double[])((object[])obj)[1];       //x轴坐标
            Y = (double[])((object[])obj)[2];       //y轴坐标

            // 参数组不含二维倾角时的梯度向量

            if (p.Length == 5)
            {
                // Round single spot: p = [amp, x centre, y centre, cr, background]. The powers of
                // cr and the doubled centres are hoisted out of the pixel loops.
                double cr_2_min = p[3] * p[3];
                double amp_2 = 2 * cr_2_min;
                double cr_2 = cr_2_min * p[3];
                double num_commom = 2 * p[1];
                double num_commom_2 = 2 * p[2];

                double Tmp_x;
                double Tmp_y;
                double Tmp_Xi_Xperi;
                double Tmp_xy_sum;
                double exp;
                double distance;

                for (int i = 0; i < X.Length; i++)
                {
                    // The x offset and its square depend only on the row, so they are computed
                    // once per i.
                    Tmp_x = p[1] - X[i];
                    Tmp_Xi_Xperi = Tmp_x * Tmp_x;
                    double num_commom_mul = 2 * X[i];
                    for (int j = 0; j < Y.Length; j++)
                    {
                        Tmp_y = p[2] - Y[j];
                        Tmp_xy_sum = Tmp_Xi_Xperi + (Tmp_y * Tmp_y);

                        // For an offset of (1, 1) and cr = 1: amp_2 = 2 and exp = e^−1 ≈ 0.368;
                        // distance = amp·exp is the spot's value at this pixel.
                        exp = Math.Exp(-Tmp_xy_sum / amp_2);
                        distance = p[0] * exp;

                        // df_dm is the model value m = background + spot. Math.Log needs m > 0: m
                        // = 0 gives −Infinity and m < 0 gives NaN, and either one spreads into f.
                        double df_dm = p[4] + distance;

                        // Adds 2m − 2d·ln m for pixel value d. With m = 4 and d = 4 this is 8 −
                        // 8·ln 4 ≈ −3.09. Terms that depend only on the data are not included, so
                        // f can be negative.
                        f += (2 * p[4]) - (2 * data[i, j] * Math.Log(df_dm)) + (2 * distance);

                        // Every derivative here has the form (2 − 2d/m)·∂m/∂p; for the amplitude,
                        // ∂m/∂amp = exp.
                        grad[0] += 2 * exp - (2 * data[i, j] * exp / df_dm);
                        // (num_commom − 2X[i]) equals 2(x0 − x), so this is (2d/m −
                        // 2)·distance·(x0 − x)/cr², the x-centre term; the y line has the same
                        // form.
                        grad[1] += ((data[i, j] * distance * (num_commom - num_commom_mul) / (p[3] * p[3] * df_dm))) - distance * (num_commom - num_commom_mul) / (p[3] * p[3]);
                        grad[2] += ((data[i, j] * distance * (num_commom_2 - 2 * Y[j]) / (p[3] * p[3] * df_dm))) - distance * (num_commom_2 - 2 * Y[j]) / (p[3] * p[3]);
                        // cr_2 holds cr³, and ∂m/∂cr = distance·r²/cr³.
                        grad[3] += 2 * distance * Tmp_xy_sum / cr_2 - 2 * data[i, j] * distance * Tmp_xy_sum / (cr_2 * df_dm);
                        // The background has slope 1, so its term is 2 − 2d/m, which is zero
                        // exactly where the model equals the pixel value.
                        grad[4] += 2 - 2 * data[i, j] / df_dm;
                    }
                }

            }

            //考虑了两个倾角的情况
            else if (p.Length == 7)
            {
                // Rotated single spot: p = [amp, x centre, y centre, phi, cr_x, cr_y, background].
                double cr_2_x = p[4] * p[4];
                double cr_2_y = p[5] * p[5];
                double cos_mul = Math.Cos(p[3]);
                double sin_mul = Math.Sin(p[3]);
                double cr_2_x_mul = cr_2_x * 2;
                double cr_2_y_mul = cr_2_y * 2;
                double cr_2_x_mul_3 = cr_2_x * p[4];
                double cr_2_y_mul_3 = cr_2_y * p[5];

                double nums;

                double Tmp_x, Tmp_XX, Tmp_XX_sin, Tmp_XX_cos;
                double Tmp_y, Tmp_YY, Tmp_YY_sin;
                double Tmp_xy_sum, Tmp_xy_sub;
                double exp;
                double dexp_dm;
                double amp_exp;
                double num_commom;
                double num_commom_5;
                double num_commom_9;
                double temp_num_mul_poisson;
                double df_dm;

                for (int i = 0; i < X.Length; i++)
                {
                    // The row-dependent parts of the rotation, cosφ·(x0 − x) and sinφ·(x0 − x),
                    // are computed once per i.
                    Tmp_x = p[1] - X[i];
                    Tmp_XX = cos_mul * Tmp_x;
                    Tmp_XX_sin = sin_mul * Tmp_x;

                    for (int j = 0; j < Y.Length; j++)
                    {
                        // nums is twice the pixel value, the 2d factor of the statistic.
                        nums = 2 * data[i, j];

                        Tmp_y = p[2] - Y[j];
                        Tmp_YY = sin_mul * Tmp_y;
                        // Tmp_XX_cos is the first rotated offset U, and Tmp_xy_sum is its square.
                        Tmp_XX_cos = Tmp_XX + Tmp_YY;
                        Tmp_xy_sum = (Tmp_XX + Tmp_YY) * (Tmp_XX + Tmp_YY);
                        // Second rotated offset, V = cosφ·(y0 − y) − sinφ·(x0 − x); it uses the
                        // same angle as cos_mul and sin_mul.
                        Tmp_YY_sin = Math.Cos(p[3]) * Tmp_y - Math.Sin(p[3]) * (Tmp_x);
                        Tmp_xy_sub = Tmp_YY_sin * Tmp_YY_sin;

                        exp = Math.Exp(-Tmp_xy_sum / cr_2_x_mul - Tmp_xy_sub / cr_2_y_mul);
                        // m = background + amp·exp; the same positivity requirement for Math.Log
                        // holds as in the round branch.
                        df_dm = p[6] + p[0] * exp;

                        // amp*指数项
                        amp_exp = p[0] * exp;
                        // 2*灰度值*amp*指数项
                        temp_num_mul_poisson = nums * amp_exp;
                        // 2*amp*指数项
                        dexp_dm = 2 * amp_exp;
                        // 变量含cos与sin
                        num_commom = cos_mul * Tmp_XX_cos / cr_2_x - sin_mul * Tmp_YY_sin / cr_2_y;
                        // 变量含cos与sin
                        num_commom_5 = cos_mul * Tmp_YY_sin / cr_2_y + sin_mul * Tmp_XX_cos / cr_2_x;
                        // Angle factor U·V·(1/cr_x² − 1/cr_y²). When cr_x = cr_y it is zero, so a
                        // round spot gets no push in phi.
                        num_commom_9 = Tmp_XX_cos * Tmp_YY_sin / cr_2_x - Tmp_XX_cos * Tmp_YY_sin / cr_2_y;

                        // Per-pixel 2m − 2d·ln m, with dexp_dm supplying the 2·amp·exp part of 2m.
                        f += 2 * p[6] - nums * Math.Log(df_dm) + dexp_dm;

                        // From here on, each slot adds (2 − 2d/m)·∂m/∂p, written as the two parts
                        // 2·∂m/∂p and 2d·∂m/∂p/m.
                        grad[0] += 2 * exp - nums * exp / df_dm;
                        // ∂m/∂x0 = −amp·exp·num_commom, so the sign pattern here is the reverse of
                        // the amplitude line.
                        grad[1] += temp_num_mul_poisson * num_commom / df_dm - dexp_dm * num_commom;
                        grad[2] += temp_num_mul_poisson * num_commom_5 / df_dm - dexp_dm * num_commom_5;
                        grad[3] += temp_num_mul_poisson * num_commom_9 / df_dm - dexp_dm * num_commom_9;
                        // cr_2_x_mul_3 holds cr_x³, and ∂m/∂cr_x = amp·exp·U²/cr_x³; dexp_dm
                        // carries the statistic's factor of 2.
                        grad[4] += dexp_dm * Tmp_xy_sum / cr_2_x_mul_3 - temp_num_mul_poisson * Tmp_xy_sum / (cr_2_x_mul_3 * df_dm);   //中心距离项
                        grad[5] += dexp_dm * Tmp_xy_sub / cr_2_y_mul_3 - temp_num_mul_poisson * Tmp_xy_sub / (cr_2_y_mul_3 * df_dm);   //中心距离项
                        // Background slot: 2 − 2d/m, as in the round branch.
                        grad[6] += 2 - nums / df_dm;
                    }
                }
            }

        }

        /// <summary>
        /// 二维高斯拟合算法目标函数（复合，C统计）
        /// </summary>
        /// <param name="p">目标函数的参数组</param>
        /// <param name="f">目标函数估计值</param>
        /// <param name="grad">拟合参数梯度估计值</param>
        /// <param name="obj">目标函数其余参数</param>
        public static void alglib_Gauss_2d_LM_LS_CSTAT_grad_compound(double[] p, ref double f, double[] grad, object obj)
        {
            // Clears the outputs because all accumulation below is additive.
            f = 0;
            for (int n = 0; n < grad.Length; n++) grad[n] = 0;

            double[,] data;
            double[] X;
            double[] Y;
            data = (double[,])((object[])obj)[0];   //灰度值
            X = (double[])((object[])obj)[1];       //x轴坐标
            Y = (double[])((object[])obj)[2];       //y轴坐标

            // The int array at obj[3] holds the component code first and the spot count second,
            // with the same meaning and layout as in the robust compound method.
            int component = ((int[])((object[])obj)[3])[0];
            int Num = ((int[])((object[])obj)[3])[1];
            int startpoint;

            // Round spots: four parameters each, plus the shared background at the end of p.
            if (component == 5)
            {
                double[] cr_2_min = new double[Num];
                double[] amp_2 = new double[Num];
                double[] cr_2 = new double[Num];
                double[] num_commom = new double[Num];
                double[] num_commom_2 = new double[Num];

                double xk;
                double yk;
                double Tmp_xy_sum;
                double df_dm;

                // Per-spot constants: cr², 2cr² and cr³, plus doubled centres used to form 2(x_k −
                // x) and 2(y_k − y).
                for (int i = 0; i < Num; i++)
                {
                    startpoint = i * (component - 1);
                    cr_2_min[i] = p[startpoint + 3] * p[startpoint + 3];
                    amp_2[i] = 2 * cr_2_min[i];
                    cr_2[i] = cr_2_min[i] * p[startpoint + 3];
                    num_commom[i] = 2 * p[startpoint + 1];
                    num_commom_2[i] = 2 * p[startpoint + 2];
                }

                // Scratch arrays reused across pixels: xi is refilled per row, while yi, xy_sum
                // and eee are refilled per pixel before being read.
                double[] xi = new double[Num];
                double[] yi = new double[Num];
                double[] xy_sum = new double[Num];
                double[] eee = new double[Num];
                for (int i = 0; i < X.Length; i++)
                {
                    for (int j = 0; j < Num; j++)
                    {
                        startpoint = j * (component - 1);
                        xi[j] = p[startpoint + 1] - X[i];
                        xi[j] *= xi[j];
                    }
                    // xk and yk are doubled coordinates, so num_commom[k] − xk = 2(x_k − x).
                    xk = 2 * X[i];
                    for (int j = 0; j < Y.Length; j++)
                    {
                        double sum_expsum = 0;
                        // df_dm starts at zero for each pixel and collects Σ amp_k·exp_k, the
                        // spots' part of the model.
                        df_dm = 0;
                        yk = 2 * Y[j];
                        for (int k = 0; k < Num; k++)
                        {

                            startpoint = k * (component - 1);
                            yi[k] = p[startpoint + 2] - Y[j];
                            yi[k] *= yi[k];
                            xy_sum[k] = xi[k] + yi[k];
                            Tmp_xy_sum = -xy_sum[k] / amp_2[k];
                            // eee[k] is kept so the gradient loop can reuse spot k's exponential
                            // without recomputing it.
                            eee[k] = Math.Exp(Tmp_xy_sum);
                            sum_expsum += eee[k];
                            df_dm += p[startpoint] * eee[k];
                        }

                        // The background is added after all spots, so df_dm is the full model m.
                        // The spot loop must finish before any gradient term is computed, because
                        // each one divides by m.
                        df_dm += p[p.Length - 1];

                        //似然函数
                        f += 2 * df_dm - 2 * data[i, j] * Math.Log(df_dm);
                        // Background term 2 − 2d/m. Math.Log above requires m > 0: zero gives
                        // −Infinity and a negative value gives NaN.
                        grad[grad.Length - 1] += 2 - 2 * data[i, j] / df_dm;

                        for (int k = 0; k < Num; k++)
                        {
                            startpoint = k * (component - 1);
                            // Amplitude term (2 − 2d/m)·exp_k, the same form as in the single-spot
                            // method but using the shared m of all spots.
                            grad[startpoint] += 2 * eee[k] - 2 * data[i,j] * eee[k] / df_dm;
                            // x-centre term (2d/m − 2)·amp_k·exp_k·(x_k − x)/cr_k², written with
                            // 2(x_k − x)/(2cr_k²) folded into num_commom[k] − xk over cr²; the y
                            // line has the same form.
                            grad[startpoint + 1] += data[i, j] * p[startpoint] * eee[k] * (num_commom[k] - xk)/(cr_2_min[k] * df_dm) - p[startpoint] * eee[k]*(num_commom[k]-xk) / cr_2_min[k];
                            grad[startpoint + 2] += data[i, j] * p[startpoint] * eee[k] * (num_commom_2[k] - yk) / (cr_2_min[k] * df_dm) - p[startpoint] * eee[k] * (num_commom_2[k] - yk) / cr_2_min[k];
                            // Width term (2 − 2d/m)·amp_k·exp_k·r_k²/cr_k³.
                            grad[startpoint + 3] += 2* p[startpoint] * eee[k] * xy_sum[k] / cr_2[k] - 2 * data[i, j] * p[startpoint] * eee[k] * xy_sum[k] / (cr_2[k] * df_dm);
                            
                        }
                    }
                }

            }

            else if (component == 7)
            {

                // Rotated spots, six parameters each: spot k occupies p[6k..6k+5]. For Num = 2
                // that is p[0..5] and p[6..11], with background p[12].
                double[] cr_2_x = new double[Num];
                double[] cr_2_y = new double[Num];
                double[] cor_p = new double[Num];
                double[] sin_p = new double[Num];
                double[] cr_2_x_mul = new double[Num];
                double[] cr_2_y_mul = new double[Num];
                double[] cr_2_x_mul_3 = new double[Num];
                double[] cr_2_y_mul_3 = new double[Num];


                double Tmp_y, yk;
                double tmp_xy_cos, tmp_yx_sin;
                double tmp_yy_cos, tmp_yx_diff;
                double df_dm;
                double exp;
                double tanp_mul;


                // Widths squared and cubed, plus cos and sin of each spot's angle, are computed
                // once per call.
                for (int i = 0; i < Num; i++)
                {
                    startpoint = i * (component - 1);
                    cr_2_x[i] = p[startpoint + 4] * p[startpoint + 4];
                    cr_2_y[i] = p[startpoint + 5] * p[startpoint + 5];
                    cor_p[i] = Math.Cos(p[startpoint + 3]);
                    sin_p[i] = Math.Sin(p[startpoint + 3]);
                    cr_2_x_mul[i] = cr_2_x[i] * 2;
                    cr_2_y_mul[i] = cr_2_y[i] * 2;
                    cr_2_x_mul_3[i] = cr_2_x[i] * p[startpoint + 4];
                    cr_2_y_mul_3[i] = cr_2_y[i] * p[startpoint + 5];
                }

                // x_tmp, xx_cos and xy_sin cache each spot's row-dependent rotation parts; the
                // remaining arrays are refilled per pixel before the gradient loop reads them.
                double[] x_tmp = new double[Num];
                double[] xx_cos = new double[Num];
                double[] xy_sin = new double[Num];
                double[] xy_ij = new double[Num];
                double[] grad_x = new double[Num];
                double[] grad_y = new double[Num];
                double[] grad_phi = new double[Num];
                double[] tmp_xx_cos = new double[Num];
                double[] tmp_yy_sin = new double[Num];
                for (int i = 0; i < X.Length; i++)
                {

                    // The x-only parts of the rotation for each spot are computed once per row.
                    for (int k = 0; k < Num; k++)
                    {
                        startpoint = k * (component - 1);
                        x_tmp[k] = p[startpoint + 1] - X[i];
                        xx_cos[k] = cor_p[k] * x_tmp[k];
                        xy_sin[k] = sin_p[k] * x_tmp[k];
                    }

                    for (int j = 0; j < Y.Length; j++)
                    {
                        df_dm = 0;
                        // yk here holds twice the pixel value, not a coordinate; it plays the role
                        // of nums in the single-spot method.
                        yk = 2 * data[i, j];
                        for (int k = 0; k < Num; k++)
                        {

                            startpoint = k * (component - 1);
                            // Builds the rotated offsets U = tmp_xy_cos and V = tmp_yx_diff for
                            // spot k, and keeps their squares for the width terms.
                            Tmp_y = p[startpoint + 2] - Y[j];
                            tmp_yx_sin = sin_p[k] * Tmp_y;
                            tmp_xy_cos = xx_cos[k] + tmp_yx_sin;
                            tmp_yy_cos = cor_p[k] * Tmp_y;
                            tmp_yx_diff = tmp_yy_cos - xy_sin[k];
                            tmp_xx_cos[k] = tmp_xy_cos * tmp_xy_cos;
                            tmp_yy_sin[k] = tmp_yx_diff * tmp_yx_diff;


                            exp = ((-tmp_xx_cos[k]) / cr_2_x_mul[k]) - (tmp_yy_sin[k] / cr_2_y_mul[k]);
                            // xy_ij[k] is spot k's exponential, kept for the gradient loop.
                            xy_ij[k] = Math.Exp(exp);
                            df_dm += p[startpoint] * xy_ij[k];

                            // grad_x, grad_y and grad_phi hold the negatives of the exponent's
                            // derivatives with respect to x_k, y_k and phi. That is why they enter
                            // grad as (2d/m − 2)·amp·exp·factor, which equals (2 − 2d/m)·∂m/∂p.
                            grad_x[k] = cor_p[k] * tmp_xy_cos / cr_2_x[k] - sin_p[k] * tmp_yx_diff / cr_2_y[k];
                            grad_y[k] = cor_p[k] * tmp_yx_diff / cr_2_y[k] + sin_p[k] * tmp_xy_cos / cr_2_x[k];
                            tanp_mul = tmp_xy_cos * tmp_yx_diff;
                            // The angle factor cancels when the two widths are equal.
                            grad_phi[k] = tanp_mul / cr_2_x[k] - tanp_mul / cr_2_y[k];
                        }
                        // Adds the background after the spot sum, so the likelihood and every
                        // gradient term use the full model m.
                        df_dm += p[p.Length - 1];



                        //似然函数
                        f += 2 * df_dm - (yk * Math.Log(df_dm));
                        // Background slot, where yk = 2d gives 2 − 2d/m.
                        grad[grad.Length - 1] += 2 - yk / df_dm;
                        for (int k = 0; k < Num; k++)
                        {
                            startpoint = k * (component - 1);
                            // Amplitude of spot k: (2 − 2d/m)·exp_k.
                            grad[startpoint] += 2 * xy_ij[k] - yk * xy_ij[k] / df_dm;

                            //x0
                            grad[startpoint + 1] += yk * p[startpoint] * xy_ij[k] * grad_x[k] / df_dm - 2 * p[startpoint] * xy_ij[k] * grad_x[k];

                            //y0
                            grad[startpoint + 2] += yk * p[startpoint] * xy_ij[k] * grad_y[k] / df_dm - 2 * p[startpoint] * xy_ij[k] * grad_y[k];

                            //phi
                            grad[startpoint + 3] += yk * p[startpoint] * xy_ij[k] * grad_phi[k] / df_dm - 2 * p[startpoint] * xy_ij[k] * grad_phi[k];

                            //cr_x, cr_y
                            grad[startpoint + 4] += 2 * p[startpoint] * xy_ij[k] * tmp_xx_cos[k] / cr_2_x_mul_3[k] - yk * p[startpoint] * xy_ij[k] * tmp_xx_cos[k] / (cr_2_x_mul_3[k] * df_dm);
                            // Width terms use the cached squared rotated offsets; cr_2_x_mul_3 and
                            // cr_2_y_mul_3 hold the cubes of the widths.
                            grad[startpoint + 5] += 2 * p[startpoint] * xy_ij[k] * tmp_yy_sin[k] / cr_2_y_mul_3[k] - yk * p[startpoint] * xy_ij[k] * tmp_yy_sin[k] / (cr_2_y_mul_3[k] * df_dm);

                        }
                    }
                }
            }
        }


        /// <summary>
        /// 摩飞函数拟合算法目标函数（最小二乘法）
        /// </summary>
        /// <param name="p">目标函数的参数组</param>
        /// <param name="f">目标函数估计值</param>
        /// <param name="grad">拟合参数梯度估计值</param>
        /// <param name="obj">目标函数其余参数</param>

        public static void alglib_Moffat_2d_LM_LS_grad(double[] p, ref double f, double[] grad, object obj)
        /*
         f(x, y)=amp*[1+((x-x0)^2+(y-y0)^2)]^(-beta)+c
         f(p,x,y)=p(1)*(1+((x-p(2))^2+(y-p(3))^2/p(4)^2))^(-p(5))+p(6) 
         p[0]__amp
         p[1]__x0
         p[2]__y0
         p[3]__peakfwhm
         p[4]__beta
         p[5]__c
        */
        {
            //f为00算法预测出来的拟合值，grad是梯度向量
            f = 0;
            // Clears the outputs; every branch below only adds into them.
            for (int n = 0; n < grad.Length; n++) grad[n] = 0;

            double[,] data;
            double[] X;
            double[] Y;

            // obj holds the grid at [0], the x coordinates at [1] and the y coordinates at [2];
            // the grid is indexed [x index, y index].
            data = (double[,])((object[])obj)[0];   //灰度值
            X = (double[])((object[])obj)[1];       //x轴坐标
            Y = (double[])((object[])obj)[2];       //y轴坐标

            // 参数组不含二维倾角时的梯度向量
            if (p.Length == 6)
            {
                // Round Moffat, p of length 6: model = amp·(1 + r²/w²)^(−beta) + background. The
                // local beta is p[4] + 1, the exponent that appears in the centre and width
                // derivatives.
                double peakfwhm_2 = p[3] * p[3];
                double beta = p[4] + 1;

                // amp·beta is the chain-rule factor shared by the centre and width derivatives.
                double amp_beta = p[0] * p[4];//amp*beta

                double num_commom = 2 * p[1];
                double num_commom_2 = 2 * p[2];
                // Width cubed, used by the width derivative.
                double peakfwhm_3 =  peakfwhm_2 * p[3]; //peakfwhm解析式要用到的参数

                for (int i = 0; i < X.Length; i++)
                {
                    // The x offset and its square depend only on the row.
                    double Tmp_x = p[1] - X[i];//x0-x
                    double Tmp_x_2 = Tmp_x * Tmp_x;//(x0-x)^2
                    double num_commom_deri = 2 * X[i];//2x
                    double num_non = num_commom - num_commom_deri;//x,p1求导

                    for (int j = 0; j < Y.Length; j++)
                    {
                        double Tmp_y = p[2] - Y[j];//y0-y
                        double Tmp_y_2 = Tmp_y * Tmp_y;//(y0-y)^2
                        double Tmp_x2_y2 = (Tmp_x_2 + Tmp_y_2);//(x0-x)^2+(y0-y)^2

                        // For r² = 4 and w = 2 this base is 2; with beta = 2 its power is 4, and
                        // amp = 10 gives a spot value of 10/4 = 2.5.
                        double peakfwhm_2_div = Tmp_x2_y2 / peakfwhm_2 + 1;//[1+((x0-x)^2+(y0-y)^2)/peakfhwm^2 ]
                        // ln(base) is needed only for the beta derivative, since d/dβ of base^(−β)
                        // is −ln(base)·base^(−β).
                        double ln = Math.Log(peakfwhm_2_div);//ln[の 　]

                        double peakfwhm_2_div_pow = Math.Pow(peakfwhm_2_div, p[4]);//[1+((x0-x)^2+(y0-y)^2)/peak^2 ]^beta
                        // The power beta+1 appears because differentiating base^(−β) by a centre
                        // or the width brings down −β·base^(−β−1).
                        double peakfwhm_2_div_pow_pow = Math.Pow(peakfwhm_2_div, beta);//[1+((x0-x)^2+(y0-y)^2)/peak^2 ]^beta+1

                        // The residual is model minus pixel value.
                        double Poisson = p[5] - data[i, j] + p[0] / peakfwhm_2_div_pow;//c-P(x,y)+A*([1+((x0-x)^2+(y0-y)^2)/peak^2 ]^(-beta)

                        // Unweighted least squares: every pixel counts equally.
                        f += Poisson * Poisson;

                        // ∂model/∂amp = base^(−beta), times the 2·residual from the square.
                        grad[0] += 2 * Poisson / peakfwhm_2_div_pow;

                        // num_non is 2(x0 − x), and ∂model/∂x0 = −amp·beta·2(x0 −
                        // x)/(w²·base^(beta+1)).
                        grad[1] += -(2 * amp_beta * num_non * Poisson) / (peakfwhm_2 * peakfwhm_2_div_pow_pow);

                        grad[2] += -(2 * amp_beta  * (num_commom_2 - 2 * Y[j]) * Poisson) / (peakfwhm_2 * peakfwhm_2_div_pow_pow);
                        // ∂model/∂w = 2·amp·beta·r²/(w³·base^(beta+1)); with the 2·residual this
                        // gives the factor 4.
                        grad[3] += 4 * amp_beta * Tmp_x2_y2 * Poisson / (peakfwhm_3 * peakfwhm_2_div_pow_pow);

                        // Beta derivative: −amp·ln(base)·base^(−beta) times 2·residual.
                        grad[4] += -(2 * p[0] * ln * Poisson) / peakfwhm_2_div_pow;

                        // The background has slope 1 in the model, so this adds 2·(background − d
                        // + spot).
                        grad[5] += 2 * p[5] - 2 * data[i, j] + 2 * p[0] / peakfwhm_2_div_pow;
                    }
                }

            }

            //考虑了两个倾角的情况
            else if (p.Length == 8)
            {
                // Rotated Moffat, p of length 8: [amp, x centre, y centre, phi, w_x, w_y, beta,
                // background].
                double cr_2_x = p[4] * p[4];
                double cr_2_y = p[5] * p[5];
                double cos_mul = Math.Cos(p[3]);
                double sin_mul = Math.Sin(p[3]);
                // tt is beta+1, the power in the centre, angle and width derivatives.
                double tt = p[6] + 1;

                double amp_beta = p[0] * p[6];
                double cr_2_x_pow = p[4] * cr_2_x; //cr_x 的立方
                double cr_2_y_pow = p[5] * cr_2_y; //cr_y 的立方

                // Doubled constants are hoisted so the pixel loop only multiplies.
                double beta_2_amp = 2 * amp_beta;
                double beta_4_amp = 4 * amp_beta;
                double cos_mul_2 = 2 * cos_mul;
                double sin_mul_2 = 2 * sin_mul;
                double ampc_2 = 2 * p[7];
                double amp_2_amp = 2 * p[0];

                double Tmp_x;//(x0-x)
                double Tmp_XX;//cos(phi)*(x0-x)
                double Tmp_XX_sin;//sin(phi)*(x0-x)
                double Tmp_y;//(y0-y)
                double Tmp_YY;//sin(phi)*(y0-y)
                double Tmp_YY_cos; //cos(phi)*(y0-y)
                double Tmp_YY_sin;//cos(phi)*(y0-y)-sin(phi)*(x0-x)

                double q_sum;
                double q_div;
                double tanp_div;
                double peak_div;

                for (int i = 0; i < X.Length; i++)
                {
                    // Row-dependent rotation parts are computed once per i.
                    Tmp_x = p[1] - X[i];
                    Tmp_XX = cos_mul * Tmp_x;
                    Tmp_XX_sin = sin_mul * Tmp_x;

                    for (int j = 0; j < Y.Length; j++)
                    {
                        Tmp_y = p[2] - Y[j];
                        Tmp_YY = sin_mul * Tmp_y;
                        // q_sum is the rotated offset U = cosφ·(x0 − x) + sinφ·(y0 − y);
                        // Tmp_YY_sin below is V.
                        q_sum = Tmp_XX + Tmp_YY; //cos(phi)*(x0-x) + sin(phi)*(y0-y)
                        q_div = (Tmp_XX + Tmp_YY) * (Tmp_XX + Tmp_YY); //((cos(phi)*(x0-x) + sin(phi)*(y0-y))^2
                        Tmp_YY_cos = cos_mul * Tmp_y;
                        Tmp_YY_sin = Tmp_YY_cos - Tmp_XX_sin;
                        tanp_div = Tmp_YY_sin * Tmp_YY_sin; //(cos(phi)*(y0-y)-sin(phi)*(x0-x))^2

                        // For real inputs the base is at least 1, so Math.Log and Math.Pow get a
                        // positive argument. With phi = 0 and w_x = w_y = w it reduces to the
                        // round base.
                        peak_div = q_div / cr_2_x + tanp_div / cr_2_y + 1; // 1+((cos(phi)*(x0-x) + sin(phi)*(y0-y))^2 / cr_x^2 + (cos(phi)*(y0-y)-sin(phi)*(x0-x))^2 / cr_y^2
                        double peakfwhm_2_div = Math.Log(peak_div); //ln[の 　]

                        double peakfwhm_2_div_pow = Math.Pow(peak_div, tt); //[1+((x-x0)^2+(y-y0)^2)/peak^2] ^(beta+1)
                        // Residual of model minus pixel value, using base^(−beta).
                        double Poisson = p[7] - data[i, j] + p[0] / Math.Pow(peak_div, p[6]);//(c-P(x,y)+amp*([1+((x0-x)^2+(y0-y)^2)/peak^2] ^ (-beta)

                        double amp_mul_p = p[0] * peakfwhm_2_div;//amp*ln[]
                        // ∂base/∂x0, from ∂U/∂x0 = cosφ and ∂V/∂x0 = −sinφ. The y factor on the
                        // next line comes from ∂U/∂y0 = sinφ and ∂V/∂y0 = cosφ.
                        double num_commom = cos_mul_2 * q_sum / cr_2_x - sin_mul_2 * Tmp_YY_sin / cr_2_y;
                        double num_commom_2 = cos_mul_2 * Tmp_YY_sin / cr_2_y + sin_mul_2 * q_sum / cr_2_x;
                        // ∂base/∂φ, from ∂U/∂φ = V and ∂V/∂φ = −U; it is zero when w_x = w_y.
                        double num_commom_3 = 2 * q_sum * Tmp_YY_sin / cr_2_x - 2 * q_sum * Tmp_YY_sin / cr_2_y;

                        // Unweighted squared residual, as in the round branch.
                        f += Poisson * Poisson;

                        grad[0] += 2 * Poisson / Math.Pow(peak_div, p[6]);

                        // ∂model/∂p = −amp·beta·∂base/∂p·base^(−beta−1) for the x centre, y centre
                        // and angle, times 2·residual.
                        grad[1] += -(beta_2_amp * num_commom * Poisson) / peakfwhm_2_div_pow;
                        grad[2] += -(beta_2_amp * num_commom_2 * Poisson) / peakfwhm_2_div_pow;
                        grad[3] += -(beta_2_amp * num_commom_3 * Poisson) / peakfwhm_2_div_pow;
                        // ∂base/∂w_x = −2U²/w_x³, so ∂model/∂w_x =
                        // 2·amp·beta·U²/(w_x³·base^(beta+1)); with 2·residual this gives the
                        // factor 4.
                        grad[4] += beta_4_amp * q_div * Poisson / (cr_2_x_pow * peakfwhm_2_div_pow);
                        grad[5] += beta_4_amp * tanp_div * Poisson / (cr_2_y_pow * peakfwhm_2_div_pow);
                        // Beta derivative: −amp·ln(base)·base^(−beta), times 2·residual.
                        grad[6] += -(2 * amp_mul_p * Poisson) / Math.Pow(peak_div, p[6]);
                        // Background slot: ampc_2 − 2d + amp_2_amp·base^(−beta) is 2·residual.
                        grad[7] += ampc_2 - 2 * data[i, j] + amp_2_amp / Math.Pow(peak_div, p[6]);
                    }
                }
            }

        }


        /// <summary>
        ///  摩飞函数拟合算法目标函数（chi2）
        /// </summary>
        /// <param name="p">目标函数的参数组</param>
        /// <param name="f">目标函数估计值</param>
        /// <param name="grad">拟合参数梯度估计值</param>
        /// <param name="obj">目标函数其余参数</param>

        public static void alglib_Moffat_2d_LM_LS_CHISQ_grad(double[] p, ref double f, double[] grad, object obj)
        /*
         f(x, y)=amp*[1+((x-x0)^2+(y-y0)^2)]^(-beta)+c
         f(p,x,y)=p(1)*(1+((x-p(2))^2+(y-p(3))^2/p(4)^2))^(-p(5))+p(6) 
         p[0]__amp
         p[1]__x0
         p[2]__y0
         p[3]__peakfwhm
         p[4]__beta
         p[5]__c
        */
        {
            //f为00算法预测出来的拟合值，grad是梯度向量
            f = 0;
            // Clears the outputs because all later steps add into them.
            for (int n = 0; n < grad.Length; n++) grad[n] = 0;

            double[,] data;
            double[] X;
            double[] Y;
            // ns is the per-pixel weight, reset for each pixel inside the loops.
            double ns;

            data = (double[,])((object[])obj)[0];   //灰度值
            X = (double[])((object[])obj)[1];       //x轴坐标
            Y = (double[])((object[])obj)[2];       //y轴坐标

            // 参数组不含二维倾角时的梯度向量
            if (p.Length == 6)
            {
                // Same round parameterization as the least-squares version; only the per-pixel
                // weighting differs.
                double peakfwhm_2 = p[3] * p[3];
                double beta = p[4] + 1;

                double amp_beta = p[0] * p[4];//amp*beta

                double num_commom = 2 * p[1];
                double num_commom_2 = 2 * p[2];
                double peakfwhm_3 =  peakfwhm_2 * p[3]; //peakfwhm解析式要用到的参数

                for (int i = 0; i < X.Length; i++)
                {
                    double Tmp_x = p[1] - X[i];//x0-x
                    double Tmp_x_2 = Tmp_x * Tmp_x;//(x0-x)^2
                    double num_commom_deri = 2 * X[i];//2x
                    double num_non = num_commom - num_commom_deri;//x,p1求导

                    for (int j = 0; j < Y.Length; j++)
                    {
                        // The weight is the pixel value itself, floored to 1 below 1: d = 25 gives
                        // 25 and d = 0.2 gives 1. This avoids dividing by zero or by a negative
                        // number.
                        if (data[i, j] < 1) ns = 1;
                        else ns = data[i, j];
                        double Tmp_y = p[2] - Y[j];//y0-y
                        double Tmp_y_2 = Tmp_y * Tmp_y;//(y0-y)^2
                        double Tmp_x2_y2 = (Tmp_x_2 + Tmp_y_2);//(x0-x)^2+(y0-y)^2

                        double peakfwhm_2_div = Tmp_x2_y2 / peakfwhm_2 + 1;//[1+((x0-x)^2+(y0-y)^2)/peakfhwm^2 ]
                        double ln = Math.Log(peakfwhm_2_div);//ln[の 　]

                        double peakfwhm_2_div_pow = Math.Pow(peakfwhm_2_div, p[4]);//[1+((x0-x)^2+(y0-y)^2)/peak^2 ]^beta
                        double peakfwhm_2_div_pow_pow = Math.Pow(peakfwhm_2_div, beta);//[1+((x0-x)^2+(y0-y)^2)/peak^2 ]^beta+1

                        // Residual of model minus pixel value, the same as in the unweighted
                        // method.
                        double Poisson = p[5] - data[i, j] + p[0] / peakfwhm_2_div_pow;//c-P(x,y)+A*([1+((x0-x)^2+(y0-y)^2)/peak^2 ]^(-beta)

                        // Each pixel adds residual²/d; for example, a residual of 5 at d = 25 adds
                        // 1.
                        f += Poisson * Poisson / ns;

                        // Every gradient term is the unweighted term divided by the same ns, so f
                        // and grad stay consistent.
                        grad[0] += 2 * Poisson / (ns * peakfwhm_2_div_pow);

                        grad[1] += -(2 * amp_beta * num_non * Poisson) / (ns * peakfwhm_2 * peakfwhm_2_div_pow_pow);

                        grad[2] += -(2 * amp_beta  * (num_commom_2 - 2 * Y[j]) * Poisson) / (ns * peakfwhm_2 * peakfwhm_2_div_pow_pow);
                        // Width term: 2·residual·∂model/∂w / ns, with ∂model/∂w =
                        // 2·amp·beta·r²/(w³·base^(beta+1)).
                        grad[3] += 4 * amp_beta * Tmp_x2_y2 * Poisson / (ns * peakfwhm_3 * peakfwhm_2_div_pow_pow);

                        grad[4] += -(2 * p[0] * ln * Poisson) / (ns * peakfwhm_2_div_pow);

                        // Background slot: 2·residual/ns.
                        grad[5] += (2 * p[5] - 2 * data[i, j] + 2 * p[0] / peakfwhm_2_div_pow) / ns;
                    }
                }

            }

            //考虑了两个倾角的情况
            else if (p.Length == 8)
            {
                // Rotated parameterization identical to the least-squares version: [amp, x, y,
                // phi, w_x, w_y, beta, background].
                double cr_2_x = p[4] * p[4];
                double cr_2_y = p[5] * p[5];
                double cos_mul = Math.Cos(p[3]);
                double sin_mul = Math.Sin(p[3]);
                double tt = p[6] + 1;

                double amp_beta = p[0] * p[6];
                double cr_2_x_pow = p[4] * cr_2_x; //cr_x 的立方
                double cr_2_y_pow = p[5] * cr_2_y; //cr_y 的立方

                double beta_2_amp = 2 * amp_beta;
                double beta_4_amp = 4 * amp_beta;
                double cos_mul_2 = 2 * cos_mul;
                double sin_mul_2 = 2 * sin_mul;
                double ampc_2 = 2 * p[7];
                double amp_2_amp = 2 * p[0];

                double Tmp_x;//(x0-x)
                double Tmp_XX;//cos(phi)*(x0-x)
                double Tmp_XX_sin;//sin(phi)*(x0-x)
                double Tmp_y;//(y0-y)
                double Tmp_YY;//sin(phi)*(y0-y)
                double Tmp_YY_cos; //cos(phi)*(y0-y)
                double Tmp_YY_sin;//cos(phi)*(y0-y)-sin(phi)*(x0-x)

                double q_sum;
                double q_div;
                double tanp_div;
                double peak_div;

                for (int i = 0; i < X.Length; i++)
                {
                    Tmp_x = p[1] - X[i];
                    Tmp_XX = cos_mul * Tmp_x;
                    Tmp_XX_sin = sin_mul * Tmp_x;

                    for (int j = 0; j < Y.Length; j++)
                    {
                        // Same weight rule as the round branch: the pixel value, floored to 1.
                        if (data[i, j] < 1) ns = 1;
                        else ns = data[i, j];
                        Tmp_y = p[2] - Y[j];
                        Tmp_YY = sin_mul * Tmp_y;
                        q_sum = Tmp_XX + Tmp_YY; //cos(phi)*(x0-x) + sin(phi)*(y0-y)
                        q_div = (Tmp_XX + Tmp_YY) * (Tmp_XX + Tmp_YY); //((cos(phi)*(x0-x) + sin(phi)*(y0-y))^2
                        Tmp_YY_cos = cos_mul * Tmp_y;
                        Tmp_YY_sin = Tmp_YY_cos - Tmp_XX_sin;
                        tanp_div = Tmp_YY_sin * Tmp_YY_sin; //(cos(phi)*(y0-y)-sin(phi)*(x0-x))^2

                        // For real inputs the base is at least 1, so the log and powers below stay
                        // finite for positive widths.
                        peak_div = q_div / cr_2_x + tanp_div / cr_2_y + 1; // 1+((cos(phi)*(x0-x) + sin(phi)*(y0-y))^2 / cr_x^2 + (cos(phi)*(y0-y)-sin(phi)*(x0-x))^2 / cr_y^2
                        double peakfwhm_2_div = Math.Log(peak_div); //ln[の 　]

                        double peakfwhm_2_div_pow = Math.Pow(peak_div, tt); //[1+((x-x0)^2+(y-y0)^2)/peak^2] ^(beta+1)
                        double Poisson = p[7] - data[i, j] + p[0] / Math.Pow(peak_div, p[6]);//(c-P(x,y)+amp*([1+((x0-x)^2+(y0-y)^2)/peak^2] ^ (-beta)

                        double amp_mul_p = p[0] * peakfwhm_2_div;//amp*ln[]
                        double num_commom = cos_mul_2 * q_sum / cr_2_x - sin_mul_2 * Tmp_YY_sin / cr_2_y;
                        double num_commom_2 = cos_mul_2 * Tmp_YY_sin / cr_2_y + sin_mul_2 * q_sum / cr_2_x;
                        double num_commom_3 = 2 * q_sum * Tmp_YY_sin / cr_2_x - 2 * q_sum * Tmp_YY_sin / cr_2_y;

                        // Weighted squared residual for this pixel.
                        f += Poisson * Poisson / ns;

                        grad[0] += 2 * Poisson / (ns * Math.Pow(peak_div, p[6]));

                        // Centre and angle terms: −2·amp·beta·∂base/∂p·residual /
                        // (ns·base^(beta+1)).
                        grad[1] += -(beta_2_amp * num_commom * Poisson) / (ns * peakfwhm_2_div_pow);
                        grad[2] += -(beta_2_amp * num_commom_2 * Poisson) / (ns * peakfwhm_2_div_pow);
                        grad[3] += -(beta_2_amp * num_commom_3 * Poisson) / (ns * peakfwhm_2_div_pow);
                        grad[4] += beta_4_amp * q_div * Poisson / (ns * cr_2_x_pow * peakfwhm_2_div_pow);
                        grad[5] += beta_4_amp * tanp_div * Poisson / (ns * cr_2_y_pow * peakfwhm_2_div_pow);
                        grad[6] += -(2 * amp_mul_p * Poisson) / (ns * Math.Pow(peak_div, p[6]));
                        // Background slot: 2·residual/ns.
                        grad[7] += (ampc_2 - 2 * data[i, j] + amp_2_amp / Math.Pow(peak_div, p[6])) / ns;
                    }
                }
            }

        }

        /// <summary>
        /// 摩飞函数拟合算法目标函数（Robust statistic）
        /// </summary>
        /// <param name="p">目标函数的参数组</param>
        /// <param name="f">目标函数估计值</param>
        /// <param name="grad">拟合参数梯度估计值</param>
        /// <param name="obj">目标函数其余参数</param>
        public static void alglib_Moffat_2d_LM_LS_ROBUST_grad(double[] p, ref double f, double[] grad, object obj)
        /*
         f(x, y)=amp*[1+((x-x0)^2+(y-y0)^2)]^(-beta)+c
         f(p,x,y)=p(1)*(1+((x-p(2))^2+(y-p(3))^2/p(4)^2))^(-p(5))+p(6) 
         p[0]__amp
         p[1]__x0
         p[2]__y0
         p[3]__peakfwhm
         p[4]__beta
         p[5]__c
        */
        {
            //f为00算法预测出来的拟合值，grad是梯度向量
            f = 0;
            // Clears the outputs because every branch only adds into them.
            for (int n = 0; n < grad.Length; n++) grad[n] = 0;

            double[,] data;
            double[] X;
            double[] Y;
            // ns is the per-pixel weight, assigned inside the loops.
            double ns;

            data = (double[,])((object[])obj)[0];   //灰度值
            X = (double[])((object[])obj)[1];       //x轴坐标
            Y = (double[])((object[])obj)[2];       //y轴坐标

            // 参数组不含二维倾角时的梯度向量
            if (p.Length == 6)
            {
                // Same round parameterization as the other Moffat costs; only the weight differs.
                double peakfwhm_2 = p[3] * p[3];
                double beta = p[4] + 1;

                double amp_beta = p[0] * p[4];//amp*beta

                double num_commom = 2 * p[1];
                double num_commom_2 = 2 * p[2];
                double peakfwhm_3 =  peakfwhm_2 * p[3]; //peakfwhm解析式要用到的参数

                for (int i = 0; i < X.Length; i++)
                {
                    double Tmp_x = p[1] - X[i];//x0-x
                    double Tmp_x_2 = Tmp_x * Tmp_x;//(x0-x)^2
                    double num_commom_deri = 2 * X[i];//2x
                    double num_non = num_commom - num_commom_deri;//x,p1求导

                    for (int j = 0; j < Y.Length; j++)
                    {
                        // The weight is √d, floored to 1 when d < 1: d = 16 gives 4 and d = 0.5
                        // gives 1. This keeps Math.Sqrt away from negative pixel values.
                        if (data[i, j] < 1) ns = 1;
                        else ns = Math.Sqrt(data[i, j]);
                        double Tmp_y = p[2] - Y[j];//y0-y
                        double Tmp_y_2 = Tmp_y * Tmp_y;//(y0-y)^2
                        double Tmp_x2_y2 = (Tmp_x_2 + Tmp_y_2);//(x0-x)^2+(y0-y)^2

                        double peakfwhm_2_div = Tmp_x2_y2 / peakfwhm_2 + 1;//[1+((x0-x)^2+(y0-y)^2)/peakfhwm^2 ]
                        double ln = Math.Log(peakfwhm_2_div);//ln[の 　]

                        double peakfwhm_2_div_pow = Math.Pow(peakfwhm_2_div, p[4]);//[1+((x0-x)^2+(y0-y)^2)/peak^2 ]^beta
                        double peakfwhm_2_div_pow_pow = Math.Pow(peakfwhm_2_div, beta);//[1+((x0-x)^2+(y0-y)^2)/peak^2 ]^beta+1

                        // Residual of model minus pixel value.
                        double Poisson = p[5] - data[i, j] + p[0] / peakfwhm_2_div_pow;//c-P(x,y)+A*([1+((x0-x)^2+(y0-y)^2)/peak^2 ]^(-beta)

                        // Each pixel adds residual²/√d; for example, a residual of 4 at d = 16
                        // adds 4.
                        f += Poisson * Poisson / ns;

                        grad[0] += 2 * Poisson / (ns * peakfwhm_2_div_pow);

                        // Centre terms: −2·amp·beta·2(x0 − x)·residual / (ns·w²·base^(beta+1));
                        // the y line uses 2(y0 − y).
                        grad[1] += -(2 * amp_beta * num_non * Poisson) / (ns * peakfwhm_2 * peakfwhm_2_div_pow_pow);

                        grad[2] += -(2 * amp_beta  * (num_commom_2 - 2 * Y[j]) * Poisson) / (ns * peakfwhm_2 * peakfwhm_2_div_pow_pow);
                        grad[3] += 4 * amp_beta * Tmp_x2_y2 * Poisson / (ns * peakfwhm_3 * peakfwhm_2_div_pow_pow);

                        // Beta term: −2·amp·ln(base)·residual / (ns·base^beta).
                        grad[4] += -(2 * p[0] * ln * Poisson) / (ns * peakfwhm_2_div_pow);

                        // Background slot: 2·residual/ns.
                        grad[5] += (2 * p[5] - 2 * data[i, j] + 2 * p[0] / peakfwhm_2_div_pow) / ns;
                    }
                }

            }

            //考虑了两个倾角的情况
            else if (p.Length == 8)
            {
                // Rotated parameterization: [amp, x, y, phi, w_x, w_y, beta, background].
                double cr_2_x = p[4] * p[4];
                double cr_2_y = p[5] * p[5];
                double cos_mul = Math.Cos(p[3]);
                double sin_mul = Math.Sin(p[3]);
                double tt = p[6] + 1;

                double amp_beta = p[0] * p[6];
                double cr_2_x_pow = p[4] * cr_2_x; //cr_x 的立方
                double cr_2_y_pow = p[5] * cr_2_y; //cr_y 的立方

                double beta_2_amp = 2 * amp_beta;
                double beta_4_amp = 4 * amp_beta;
                double cos_mul_2 = 2 * cos_mul;
                double sin_mul_2 = 2 * sin_mul;
                double ampc_2 = 2 * p[7];
                double amp_2_amp = 2 * p[0];

                double Tmp_x;//(x0-x)
                double Tmp_XX;//cos(phi)*(x0-x)
                double Tmp_XX_sin;//sin(phi)*(x0-x)
                double Tmp_y;//(y0-y)
                double Tmp_YY;//sin(phi)*(y0-y)
                double Tmp_YY_cos; //cos(phi)*(y0-y)
                double Tmp_YY_sin;//cos(phi)*(y0-y)-sin(phi)*(x0-x)

                double q_sum;
                double q_div;
                double tanp_div;
                double peak_div;

                for (int i = 0; i < X.Length; i++)
                {
                    // Row-dependent rotation parts are hoisted out of the y loop.
                    Tmp_x = p[1] - X[i];
                    Tmp_XX = cos_mul * Tmp_x;
                    Tmp_XX_sin = sin_mul * Tmp_x;

                    for (int j = 0; j < Y.Length; j++)
                    {
                        // Weight √d, floored to 1 for d below 1.
                        if (data[i, j] < 1) ns = 1;
                        else ns = Math.Sqrt(data[i, j]);
                        Tmp_y = p[2] - Y[j];
                        Tmp_YY = sin_mul * Tmp_y;
                        q_sum = Tmp_XX + Tmp_YY; //cos(phi)*(x0-x) + sin(phi)*(y0-y)
                        q_div = (Tmp_XX + Tmp_YY) * (Tmp_XX + Tmp_YY); //((cos(phi)*(x0-x) + sin(phi)*(y0-y))^2
                        Tmp_YY_cos = cos_mul * Tmp_y;
                        Tmp_YY_sin = Tmp_YY_cos - Tmp_XX_sin;
                        tanp_div = Tmp_YY_sin * Tmp_YY_sin; //(cos(phi)*(y0-y)-sin(phi)*(x0-x))^2

                        // The base is 1 plus the two scaled squared rotated offsets, so it is at
                        // least 1 for real inputs.
                        peak_div = q_div / cr_2_x + tanp_div / cr_2_y + 1; // 1+((cos(phi)*(x0-x) + sin(phi)*(y0-y))^2 / cr_x^2 + (cos(phi)*(y0-y)-sin(phi)*(x0-x))^2 / cr_y^2
                        double peakfwhm_2_div = Math.Log(peak_div); //ln[の 　]

                        double peakfwhm_2_div_pow = Math.Pow(peak_div, tt); //[1+((x-x0)^2+(y-y0)^2)/peak^2] ^(beta+1)
                        double Poisson = p[7] - data[i, j] + p[0] / Math.Pow(peak_div, p[6]);//(c-P(x,y)+amp*([1+((x0-x)^2+(y0-y)^2)/peak^2] ^ (-beta)

                        double amp_mul_p = p[0] * peakfwhm_2_div;//amp*ln[]
                        double num_commom = cos_mul_2 * q_sum / cr_2_x - sin_mul_2 * Tmp_YY_sin / cr_2_y;
                        double num_commom_2 = cos_mul_2 * Tmp_YY_sin / cr_2_y + sin_mul_2 * q_sum / cr_2_x;
                        double num_commom_3 = 2 * q_sum * Tmp_YY_sin / cr_2_x - 2 * q_sum * Tmp_YY_sin / cr_2_y;

                        // Squared residual divided by √d.
                        f += Poisson * Poisson / ns;

                        grad[0] += 2 * Poisson / (ns * Math.Pow(peak_div, p[6]));

                        // Centre and angle terms use the same derivative factors as the unweighted
                        // rotated branch, divided by ns.
                        grad[1] += -(beta_2_amp * num_commom * Poisson) / (ns * peakfwhm_2_div_pow);
                        grad[2] += -(beta_2_amp * num_commom_2 * Poisson) / (ns * peakfwhm_2_div_pow);
                        grad[3] += -(beta_2_amp * num_commom_3 * Poisson) / (ns * peakfwhm_2_div_pow);
                        // Width terms: 4·amp·beta·(rotated offset)²·residual /
                        // (ns·w³·base^(beta+1)).
                        grad[4] += beta_4_amp * q_div * Poisson / (ns * cr_2_x_pow * peakfwhm_2_div_pow);
                        grad[5] += beta_4_amp * tanp_div * Poisson / (ns * cr_2_y_pow * peakfwhm_2_div_pow);
                        grad[6] += -(2 * amp_mul_p * Poisson) / (ns * Math.Pow(peak_div, p[6]));
                        // Background slot: 2·residual/ns.
                        grad[7] += (ampc_2 - 2 * data[i, j] + amp_2_amp / Math.Pow(peak_div, p[6])) / ns;
                    }
                }
            }

        }
    }
}
