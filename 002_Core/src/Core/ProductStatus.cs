/*
 * Holds one public static flag, IsEvaluationReached, shared across the process.
 */
namespace Core {
    public class ProductStatus {
        public static bool IsEvaluationReached;
    }
}
